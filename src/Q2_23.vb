' Sets the APA bibliography style before a task run and marks a caption task. Every paragraph that
' starts with the expected figure caption must be followed by a paragraph holding exactly the
' bracketed citation text.
Imports System.IO
Imports Microsoft.Office.Interop

Public Class Q2_23
    Inherits Q2_Pj8Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ223")

    Private studyFolderPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

    Private strHistoryFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

    Private resultFolderPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

    Public Overrides Sub BeforeProject(isTask As Boolean)
        MyBase.BeforeProject(isTask)
        If isTask = True Then
            Dim doc As Word.Document = _Word.App.ActiveDocument
            doc.Bibliography.BibliographyStyle = "APA"
        End If

    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        logger.Info("QE01")

        Try
            Dim paragraphs As Word.Paragraphs = _Word.App.ActiveDocument.Paragraphs
            For i As Integer = 1 To paragraphs.Count
                ' Each matching paragraph adds its own result, so a second caption followed by a
                ' wrong paragraph fails the mark. A match on the last paragraph throws at i + 1
                ' and is recorded as a failure.
                If paragraphs.Item(i).Range.Text.StartsWith("図 a知的財産権の分類" & vbCr) = True Then
                    result.AddResult(paragraphs.Item(i + 1).Range.Text = "[知的財産権手引き]" & vbCr)

                End If
            Next

        Catch ex As Exception
            logger.Warn("QE03")
            result.AddResult(False)
        End Try

        logger.Info("QE02")
        Return result.IsRight
    End Function

End Class
