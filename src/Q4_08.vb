' Grades a macro task by reading the VBA code of the active Word document and comparing it with
' six expected lines. Mark collects code lines through GetMacroCodeList and then applies four
' checks. It requires at least six lines, the expected lines in order via _IsRightWith, an exact
' count of six, and macro recording switched off.
Imports log4net
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Vbe.Interop

Public Class Q4_08

    Inherits Q4_Pj2Base

    Dim logger As ILog = LogManager.GetLogger("LQ408")

    'Pj−4−2−8
    'Pj−4−2−6の文書を開き、以下の設定を行ってから「mogi4-08.docm」というファイル名で保存してください。フォルダーの場所は変更しないものとします。 
    '文書に以下のマクロを登録してください。 
    '・太字を設定するマクロ 
    'マクロ名を「項目強調」としてください。 
    'Sub項目強調() 
    '    Selection.Font.Bold = True 
    'End Sub
    '・書式をクリアするマクロ
    'マクロ名を「強調解除」としてください。
    'Sub強調解除() 
    '    Selection.ClearFormatting 
    'End Sub

    Protected Overrides Function Mark() As Boolean

        Dim rc As New clsResult()

        logger.Info("QE01")

        Try
            With _Word.App.ActiveDocument
                ' A document with no VB components adds no result at all and skips UndoClear.
                If .VBProject.VBComponents.Count > 0 Then

                    'マクロコードはコメントを削除して、改行コードで１行１行分解
                    Dim codeLines As List(Of String) = GetMacroCodeList(.VBProject.VBComponents)

                    rc.AddResult(codeLines.Count >= 6)

                    '正しい設定
                    Dim rightMacroLines As String() = {
                            "Sub 項目強調()",
                            "    Selection.Font.Bold = True",
                            "End Sub",
                            "Sub 強調解除()",
                            "    Selection.ClearFormatting",
                            "End Sub"}

                    Dim rResult As New clsResult()
                    ' Matching is an ordered subsequence test, so extra lines between expected
                    ' ones pass this check but fail the exact count check below.
                    rResult.AddResult(_IsRightWith(codeLines.ToArray(), rightMacroLines))
                    rc.AddResult(rResult.IsRight)

                    rc.AddResult(codeLines.Count = rightMacroLines.Length)

                    rc.AddResult(Not _Word.IsMacroRecording())

                    .UndoClear()
                End If
            End With

        Catch ex As Exception
            logger.Warn("QE03")
            rc.AddResult(False)

        End Try

        logger.Info("QE02")
        Return rc.IsRight
    End Function

    Private Function _IsRightWith(ByVal codeLines() As String, ByVal rightLines() As String) As Boolean

        Dim rc As New clsResult()

        Try
            Dim nRCnt As Integer = 0
            For Each strLine As String In codeLines
                ' nRCnt is a cursor into rightLines that advances only on a match. For example,
                ' code lines A, X, B, C, D, E, F reach 6 and pass, while A, C, B, ... stops short.
                ' Exiting once all are found keeps rightLines(nRCnt) in range.
                If clsOfficeQuest.CompCode(strLine, rightLines(nRCnt)) Then
                    nRCnt += 1
                    If nRCnt >= rightLines.Length Then Exit For
                End If
            Next

            rc.AddResult(nRCnt >= rightLines.Length)

        Catch ex As Exception
            ' When codeLines is non-empty but rightLines is empty, the first index throws and the
            ' result is False.
            rc.AddResult(False)
        End Try

        Return rc.IsRight
    End Function

End Class
