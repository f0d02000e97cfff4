Imports MOS365.MOSGlobal
Imports System.Windows.Forms


''' <summary>
''' Grades one task by checking that the active Word document has automatic hyphenation turned on,
''' with Mark overriding the base grading hook.
''' </summary>
Public Class Q1_16
    Inherits Q1_Pj5Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ116")
    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        logger.Info("QE01")

        Try
            Dim wdApp = _Word.App
            Dim aDoc = wdApp.ActiveDocument
            ' Passes only when automatic hyphenation is turned on for the document.
            result.AddResult(aDoc.AutoHyphenation)
        Catch ex As Exception
            logger.Warn("QE03")
            ' Any error while reading from Word, such as having no open document, records a failed
            ' check instead of propagating.
            result.AddResult(False)
        End Try
        logger.Info("QE02")
        Return result.IsRight
    End Function
End Class
