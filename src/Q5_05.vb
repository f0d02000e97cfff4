' Grades one point, whether the active Word document's Final property is set, and counts any
' exception while reading it as a failed check.
Imports Microsoft.Office.Interop

Public Class Q5_05
    Inherits Q5_Pj2Base

    Dim logger As log4net.ILog = log4net.LogManager.GetLogger("LQ505")

    Public Sub New()
    End Sub

    Protected Overrides Function Mark() As Boolean

        Dim result As New clsResult
        logger.Info("QE01")
        Try

            Dim currentdoc As Word.Document = Me._Word.App.ActiveDocument
            result.AddResult(currentdoc.Final)

        Catch ex As Exception
            logger.Warn("QE03")
            result.AddResult(False)
        End Try
        logger.Info("QE02")

        Return result.IsRight
    End Function
End Class
