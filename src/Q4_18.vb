' Grades a Word formatting exercise by scanning the active document's paragraphs in order and
' checking character formatting in two places: seven characters in the paragraph that opens with
' the event date, and five characters in the Q&A heading. The scan keeps state, because the first
' check must pass before the participants' voices heading is reached. Otherwise the loop stops
' there and never reaches the Q&A heading. One combined pass/fail goes into a clsResult, and any
' exception counts as a fail.
Imports log4net
Imports Microsoft.Office.Interop

Public Class Q4_18
    Inherits Q4_Pj5Base

    '====================================================================================================
    '　Constructor
    '====================================================================================================

    '宣言
    Dim logger As ILog = LogManager.GetLogger("LQ418")
    Private Structure SYOSIKI
        '書式にて記憶する。
        Dim pPr As String
        Dim rPr As String
    End Structure

    Public Sub New()
    End Sub

    '====================================================================================================
    '　Reference Answer Mark
    '====================================================================================================
    Protected Overrides Function Mark() As Boolean
        logger.Info("QE01")

        Dim objResult As New clsResult()

        Try
            Dim wdDoc As Word.Document

            wdDoc = _Word.App.ActiveDocument

            Dim Paras As Word.Paragraphs
            Dim iCount As Integer
            Paras = wdDoc.Paragraphs
            iCount = Paras.Count

            ' iCnt23 must end at exactly 7 and iCnt24 at exactly 5; bUnderLine18 records that the
            ' date-paragraph check passed.
            Dim iCnt23 As Integer = 0
            Dim iCnt24 As Integer = 0
            Dim bUnderLine18 As Boolean = False
            For CtlInt As Integer = 1 To iCount

                Dim strRange As String = Paras(CtlInt).Range.Text
                If strRange.StartsWith("去る9月25日（水）") Then
                    Dim idx As Integer = strRange.IndexOf("佐")
                    ' i covers seven values starting at the zero-based offset of the first "佐",
                    ' but the cases test absolute 1-based Characters positions 138–144. All seven
                    ' can match only when that offset is 138; at offset 140, for example, only
                    ' 140–144 are tested and the count tops out at 5.
                    For i = idx To strRange.IndexOf("佐") + 6
                        Select Case i
                            ' These five characters must be single-underlined, bold and italic in
                            ' automatic colour.
                            Case 139, 140, 141, 142, 143
                                If Paras(CtlInt).Range.Characters(i).Font.Underline = Word.WdUnderline.wdUnderlineSingle AndAlso
                                Paras(CtlInt).Range.Characters(i).Font.Name = "游明朝" AndAlso
                                Paras(CtlInt).Range.Characters(i).Font.Size = 10.5 AndAlso
                                Paras(CtlInt).Range.Characters(i).Font.Bold = True AndAlso
                                Paras(CtlInt).Range.Characters(i).Font.Color = Word.WdColor.wdColorAutomatic AndAlso
                                Paras(CtlInt).Range.Characters(i).Font.Italic = True Then
                                    iCnt23 = iCnt23 + 1
                                End If
                            ' The neighbouring positions must be italic but neither underlined nor
                            ' bold, so formatting one character too many fails.
                            Case 138, 144
                                If Paras(CtlInt).Range.Characters(i).Font.Underline = Word.WdUnderline.wdUnderlineNone AndAlso
                                Paras(CtlInt).Range.Characters(i).Font.Name = "游明朝" AndAlso
                                Paras(CtlInt).Range.Characters(i).Font.Size = 10.5 AndAlso
                                Paras(CtlInt).Range.Characters(i).Font.Bold = False AndAlso
                                Paras(CtlInt).Range.Characters(i).Font.Color = Word.WdColor.wdColorAutomatic AndAlso
                                Paras(CtlInt).Range.Characters(i).Font.Italic = True Then
                                    iCnt23 = iCnt23 + 1
                                End If
                        End Select
                    Next

                    ' Any shortfall ends the whole scan, leaving iCnt24 at 0. iCnt23 is never
                    ' reset, so a second paragraph with the same opening pushes it past 7, which
                    ' also fails.
                    If iCnt23 = 7 Then
                        bUnderLine18 = True
                    Else
                        Exit For
                    End If
                ElseIf strRange.StartsWith("参加者の皆様の声") Then
                    If bUnderLine18 Then
                        Continue For
                    End If
                    Exit For
                ElseIf strRange.StartsWith("■　栄養教諭　佐々木先生とのQ&A　■") Then
                    ' Characters is 1-based, so Characters(offset+1) is the "佐" itself. The five
                    ' characters from there must be underlined and bold but not italic.
                    Dim idx As Integer = strRange.IndexOf("佐") + 1
                    For i = idx To strRange.IndexOf("佐") + 5
                        If Paras(CtlInt).Range.Characters(i).Font.Underline = Word.WdUnderline.wdUnderlineSingle AndAlso
                        Paras(CtlInt).Range.Characters(i).Font.Name = "游明朝" AndAlso
                        Paras(CtlInt).Range.Characters(i).Font.Size = 10.5 AndAlso
                        Paras(CtlInt).Range.Characters(i).Font.Bold = True AndAlso
                        Paras(CtlInt).Range.Characters(i).Font.Color = Word.WdColor.wdColorAutomatic AndAlso
                        Paras(CtlInt).Range.Characters(i).Font.Italic = False Then
                            iCnt24 = iCnt24 + 1
                        End If
                    Next

                End If
            Next

            ' All three conditions are folded into one item for this question.
            objResult.AddResult(bUnderLine18 AndAlso iCnt23 = 7 AndAlso iCnt24 = 5)
            wdDoc.UndoClear()

        Catch ex As Exception
            logger.Warn("QE03")
            ' An exception, such as a COM failure while reading fonts, records a failed item so
            ' IsRight comes back false.
            objResult.AddResult(False)
        End Try

        logger.Info("QE02")

        Return objResult.IsRight
    End Function
End Class
