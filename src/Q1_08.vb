' Prepares and grades a bibliography task in Word. BeforeProject sets the active document's
' bibliography style to APA for tasks. Mark requires exactly one source, the "参照文献" heading as
' paragraph 11, and the entry for the expected author as paragraph 12.
Imports Microsoft.Office.Interop

Public Class Q1_08
    Inherits Q1_Pj2Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ108")

    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides Sub BeforeProject(isTask As Boolean)
        If isTask Then
            Dim wdDoc As Microsoft.Office.Interop.Word.Document = _Word.App.ActiveDocument
            wdDoc.Bibliography.BibliographyStyle = "APA"
        End If
    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim tkResult As clsResult = New clsResult
        logger.Info("QE01")

        Try
            Dim wdDoc As Word.Document = _Word.App.ActiveDocument
            Dim wdParas As Word.Paragraphs = wdDoc.Paragraphs
            Dim wdParaCount As Integer = wdParas.Count
            Dim bibliHeading As Integer = 0
            Dim bibliAuthor As Integer = 0

            ' Returning here skips the QE02 log line and UndoClear; the check fails when the
            ' document has zero sources or more than one.
            If wdDoc.Bibliography.Sources.Count <> 1 Then
                Return False
            End If

            Dim WdSource As Word.Source = wdDoc.Bibliography.Sources(1)
            For pCntr As Integer = 1 To wdParaCount
                Dim paraText As String = wdParas(pCntr).Range.Text
                ' In the numbered ISO 690 style each entry starts with "1. " before the author, so
                ' the expected prefix differs. Later matching paragraphs overwrite earlier ones,
                ' so the 1-based index of the last match is the one compared.
                If wdDoc.Bibliography.BibliographyStyle = "ISO 690: 参照番号" Then
                    If paraText.StartsWith("1. 山田太郎") Then
                        bibliAuthor = pCntr
                    End If
                Else
                    If paraText.StartsWith("山田太郎") Then
                        bibliAuthor = pCntr
                    End If
                End If
                If paraText.StartsWith("参照文献") Then
                    bibliHeading = pCntr
                End If
            Next

            tkResult.AddResult(bibliAuthor = 12)

            tkResult.AddResult(bibliHeading = 11)


            wdDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            tkResult.AddResult(False)

        End Try
        logger.Info("QE02")
        Return tkResult.IsRight
    End Function
End Class
