' Grades a Word task by finding two paragraphs by their exact text and checking that each has font
' color 192 and size 16. The first paragraph is searched from the start, and the second search
' begins at the index where the first was found. A paragraph that is not found adds one False
' check instead of its two format checks, and any exception adds a False check.
Imports log4net
Imports Microsoft.Office.Interop
Public Class Q3_12
    Inherits Q3_Pj4Base

    Private logger As ILog = LogManager.GetLogger("LQ312")
    Public Sub New()
        MyBase.New()
    End Sub
    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        logger.Info("QE01")

        Try
            Dim doc As Word.Document = _Word.App.ActiveDocument
            Dim paras As Word.Paragraphs = doc.Paragraphs
            Dim startIdx As Integer = 0
            Dim startCount As Integer = paras.Count
            Dim isFind As Integer = 0
            For i = 1 To startCount
                ' CompStr is given the text with its trailing paragraph mark, so the match must be
                ' the paragraph's entire text.
                If clsOfficeQuest.CompStr(paras.Item(i).Range.Text, "月曜日から土曜日" & vbCr) Then
                    startIdx = i
                    isFind = 1
                    Exit For
                End If
            Next i

            If isFind > 0 Then
                ' Range.Font describes the whole paragraph, so mixed colors or sizes inside it
                ' make these checks fail.
                result.AddResult(CInt(paras.Item(startIdx).Range.Font.Color) = 192)
                result.AddResult(paras.Item(startIdx).Range.Font.Size = 16)
            Else
                result.AddResult(False)
            End If

            Dim isFind2 As Integer = 0
            ' The loop starts at the first match's index, and startIdx is overwritten when the
            ' second paragraph is found.
            For i = startIdx To startCount

                If clsOfficeQuest.CompStr(paras.Item(i).Range.Text, "日曜日・祝日" & vbCr) Then
                    startIdx = i
                    isFind2 = 1
                    Exit For
                End If
            Next i

            If isFind2 > 0 Then
                result.AddResult(CInt(paras.Item(startIdx).Range.Font.Color) = 192)
                result.AddResult(paras.Item(startIdx).Range.Font.Size = 16)

            Else
                result.AddResult(False)

            End If

            doc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            result.AddResult(False)
        End Try

        logger.Info("QE02")
        Return result.IsRight
    End Function
End Class
