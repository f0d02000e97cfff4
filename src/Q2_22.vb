' Marks a table-of-figures task in the active Word document. It checks the table-of-figures
' style's font, that exactly one table of figures exists with dot leaders and no heading styles,
' and that its first entry reads the expected caption with page 3. Only when all of these pass
' does it find the heading paragraph and require the next paragraph to be that same entry. Any
' exception records a failure.
Imports Microsoft.Office.Interop

Public Class Q2_22
    Inherits Q2_Pj8Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ222")

    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        logger.Info("QE01")

        Try
            Dim doc As Word.Document = _Word.App.ActiveDocument
            If doc.TablesOfFigures.Count >= 1 Then
                Dim tofs As Word.TablesOfFigures = doc.TablesOfFigures

                ' If no style has this local name, no font results are added, and the remaining
                ' checks decide the mark alone.
                For Each st As Word.Style In _Word.App.ActiveDocument.Styles
                    If st.NameLocal = "図表目次" Then
                        result.AddResult(st.Font.Color = Word.WdColor.wdColorAutomatic)
                        result.AddResult(st.Font.Bold = True)
                        ' Word reports Italic as 0 when it is off, so the comparison uses 0.
                        result.AddResult(st.Font.Italic = 0)
                        result.AddResult(st.Font.Size = 10)
                        Exit For
                    End If
                Next

                Dim sentence As String = doc.TablesOfFigures.Item(1).Range.Sentences.Item(1).Text

                result.AddResult(doc.TablesOfFigures.Count = 1)
                result.AddResult(doc.TablesOfFigures.Item(1).UseHeadingStyles = False)
                result.AddResult(doc.TablesOfFigures.Item(1).TabLeader = Word.WdTabLeader.wdTabLeaderDots)
                result.AddResult(doc.TablesOfFigures.Item(1).Range.Sentences.Item(1).Text = "表 a代表的な著作者人格権" & vbTab & "3" & vbCr)

            Else
                result.AddResult(False)
            End If


            If result.IsRight = True Then
                Dim paragraphs As Word.Paragraphs = _Word.App.ActiveDocument.Paragraphs
                Dim index As Integer = 0
                ' If no paragraph matches the heading, index stays 0, and paragraph 1 is compared
                ' instead.
                For i As Integer = 1 To paragraphs.Count
                    If paragraphs.Item(i).Range.Text = "表一覧" & vbCr Then
                        index = i
                        Exit For
                    End If
                Next
                result.AddResult(paragraphs.Item(index + 1).Range.Text = "表 a代表的な著作者人格権" & vbTab & "3" & vbCr)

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
