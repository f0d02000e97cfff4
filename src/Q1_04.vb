' Grades a capitalisation task in the active Word document. Mark scans paragraphs for the
' company-name line and counts the characters from the first "F" to the first "Y" that carry the
' All Caps font setting. It passes only when that count is exactly 15.
Imports Microsoft.Office.Interop

Public Class Q1_04
    Inherits Q1_Pj1Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ104")

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim tkResult As clsResult = New clsResult
        Dim wdDoc As Word.Document = Nothing
        Dim wdParas As Word.Paragraphs
        Dim wdParaStart As Integer = 0
        Dim wdParaEnd As Integer = 0
        logger.Info("QE01")

        Try
            wdDoc = _Word.App.ActiveDocument
            wdParas = _Word.App.ActiveDocument.Paragraphs
            Dim paraCount As Integer = wdParas.Count
            Dim allCapsCnt As Integer = 0


            ' Scanning stops at the address line, so only paragraphs before it are examined;
            ' counts from more than one matching company line add together.
            For pCntr As Integer = 1 To paraCount
                If wdParas(pCntr).Range.Text.StartsWith("社名" & ChrW(12288) & "株式会社") Then
                    Dim txt As String = wdParas(pCntr).Range.Text
                    wdParaStart = txt.IndexOf("F")
                    wdParaEnd = txt.IndexOf("Y")
                    If wdParaEnd = -1 Then Exit For
                    ' IndexOf is 0-based and Range.Characters is 1-based, so adding 1 maps each
                    ' index onto its character, and the range includes both the F and the Y. For
                    ' example, if F directly follows the 7-character prefix, it is at index 7 and
                    ' is Characters(8).
                    For chCntr As Integer = (wdParaStart + 1) To (wdParaEnd + 1)
                        If Not wdParas(pCntr).Range.Characters(chCntr).Text = " " Then
                            If wdParas(pCntr).Range.Characters(chCntr).Font.AllCaps = True Then
                                allCapsCnt += 1
                            End If
                        End If
                    Next
                ElseIf wdParas(pCntr).Range.Text.StartsWith("住所" & ChrW(12288) & "東京都渋谷区渋谷") Then
                    Exit For
                End If
            Next

            tkResult.AddResult(allCapsCnt = 15)

            wdDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            tkResult.AddResult(False)

        End Try
        logger.Info("QE02")
        Return tkResult.IsRight
    End Function
End Class
