' Grades the active Word document by scanning its paragraphs in order: a paragraph that starts
' with the target text must have no underline and must have double strikethrough, and any other
' paragraph with double strikethrough records a failure and ends the scan.
Imports Microsoft.Office.Interop

Public Class Q3_23
    Inherits Q3_Pj7Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ323")

    Protected Overrides Function Mark() As Boolean

        Dim Result = New clsResult

        logger.Info("QE01")

        Try
            Dim paras As Word.Paragraphs = _Word.App.ActiveDocument.Paragraphs
            Dim i As Integer = 1
            ' Paragraphs are indexed from 1, and a failing paragraph that comes before the target
            ' one stops the loop before the target is checked.
            For i = 1 To paras.Count
                If (paras(i).Range.Text.StartsWith("第1回：2024/12/25～27（受付終了）")) Then
                    Result.AddResult(paras(i).Range.Font.Underline = Word.WdUnderline.wdUnderlineNone)
                    Result.AddResult(paras(i).Range.Font.DoubleStrikeThrough = True)
                Else
                    If (paras(i).Range.Font.DoubleStrikeThrough = True) Then
                        Result.AddResult(False)
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            logger.Warn("QE03")
            Result.AddResult(False)
        End Try

        logger.Info("QE02")

        Return Result.IsRight

    End Function
End Class
