' Grades a track-changes exercise and carries Word's DefaultLegalBlackline option across runs of
' the question. BeforeProject copies the practice document from the resources folder into the
' study folder and restores the option from a small Shift_JIS text file holding 0 or 1.
' AfterProject writes the current option back to that file when ExamEnd is False, then closes Word
' and deletes the copied document. Mark requires exactly three revisions in a fixed order, with
' the option switched on. AfterClose deletes the backup file when the item finishes.
Imports log4net
Imports System.IO
Imports Microsoft.Office.Interop

Public Class Q4_20
    Inherits Q4_Pj6Base

    '====================================================================================================
    '　Constructor
    '====================================================================================================

    '宣言
    Dim logger As ILog = LogManager.GetLogger("LQ420")

    Public Sub New()
    End Sub

#Region "オーバーライド"
    '----------------------------------------------------------------------------------------------------
    '　1項目終了処理
    '----------------------------------------------------------------------------------------------------
    Public Overrides Sub AfterClose()
        ' レジストリ操作
        Dim fileName As String = "regiq4-6-1_SaveInterval.txt"
        Dim filePath As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup", fileName)
        If File.Exists(filePath) Then File.Delete(filePath)
    End Sub
#End Region


    '====================================================================================================
    '　Reference Answer Mark
    '====================================================================================================
    Protected Overrides Function Mark() As Boolean

        Dim result As New clsResult()
        logger.Info("QE01")

        Try
            Dim wdDoc As Word.Document

            'デフォルト表示を印刷レイアウトに変更
            _Word.App.ActiveWindow.ActivePane.View.Type = Word.WdViewType.wdPrintView
            'ファイルの保存先を作成
            Dim docPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            'デフォルト表示を印刷レイアウトに変更
            _Word.App.ActiveWindow.ActivePane.View.Type = Word.WdViewType.wdPrintView

            wdDoc = _Word.App.ActiveDocument
            ' The count must be exactly three. With two or four revisions, one failing item is
            ' added and no per-revision checks run.
            If _Word.App.ActiveDocument.Revisions.Count = 3 Then
                'レビューのタイプチェック
                For i = 1 To wdDoc.Revisions.Count
                    Dim rev = wdDoc.Revisions(i)
                    ' Revisions are checked by index, so order matters: insert "3", delete "6",
                    ' insert "、広場". Each adds two items, type and text, for six in total.
                    Select Case i
                        Case 1
                            result.AddResult(rev.Type = Word.WdRevisionType.wdRevisionInsert)
                            result.AddResult(rev.Range.Text = "3")
                        Case 2
                            result.AddResult(rev.Type = Word.WdRevisionType.wdRevisionDelete)
                            result.AddResult(rev.Range.Text = "6")
                        Case 3
                            result.AddResult(rev.Type = Word.WdRevisionType.wdRevisionInsert)
                            result.AddResult(rev.Range.Text = "、広場")
                    End Select

                Next
            Else
                '3件じゃなかったFalse
                result.AddResult(False)
            End If

            ' This item is added whatever the revision count, so the answer fails unless the
            ' option is on at marking time.
            result.AddResult(_Word.App.DefaultLegalBlackline)

        Catch ex As Exception
            logger.Warn("QE03")
            result.AddResult(False)
        End Try

        logger.Info("QE02")

        Return result.IsRight
    End Function

    Public Overrides Sub BeforeProject(isTask As Boolean)

        Dim wordData As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim backup As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim resoucesPath = clsMosBase.GetResourcesFolderPath(4)
        Dim dstFilePath As String = Path.Combine(wordData, "施設案内（田村修正）.docx")
        'ファイルをコピー
        clsCommon.CopyFile(Path.Combine(resoucesPath, "施設案内（田村修正）.docx"), dstFilePath)


        Dim qs As fomExam = My.Forms.fomExam

        'レジストリが存在しているかチェック
        Dim fileName As String = "regiq4-6-1_SaveInterval.txt"
        Dim filePath As String = ""
        Dim DefaultLegalBlackline As Boolean = True

        ' While ExamEnd is False, the value comes from the backup folder that AfterProject writes;
        ' otherwise it comes from the study folder.
        If qs.ExamEnd = False Then
            filePath = Path.Combine(backup, fileName)
        Else
            filePath = Path.Combine(wordData, fileName)
        End If

        If File.Exists(filePath) Then
            Using streamReader As New StreamReader(filePath, System.Text.Encoding.GetEncoding("shift_jis"))
                ' Comparing the CInt result with False treats 0 as False and any other integer as
                ' True. Non-numeric text makes CInt throw, and nothing here catches it.
                If CInt(streamReader.ReadToEnd()) = False Then
                    DefaultLegalBlackline = False
                Else
                    DefaultLegalBlackline = True
                End If
                streamReader.Close()
            End Using

            ' The option changes only when the file exists; otherwise Word keeps its current
            ' value.
            _Word.App.DefaultLegalBlackline = DefaultLegalBlackline

        End If

        ' 最近使用したファイル設定変更
        _Word.App.DisplayRecentFiles = False
    End Sub

    Public Overrides Sub AfterProject(isTask As Boolean)
        Dim docPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim backup As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        ' The copied document is deleted last, after Word has been closed, because Word keeps an
        ' open document locked.
        Dim filePath As String = Path.Combine(docPath, "施設案内（田村修正）.docx")
        Dim resultPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result", "regiq4-6-1_SaveInterval.txt")

        ' ExamEnd selects the branch: False saves the option for the next BeforeProject, True
        ' deletes the copy of the setting file in the Result folder.
        Dim qs As fomExam = My.Forms.fomExam

        '強制終了の場合
        If qs.ExamEnd = False Then
            ' レジストリ操作
            Dim fileName As String = "regiq4-6-1_SaveInterval.txt"
            ' The file is overwritten, not appended, using the same Shift_JIS encoding that
            ' BeforeProject reads with.
            Using oSw As New StreamWriter(Path.Combine(backup, fileName), False, System.Text.Encoding.GetEncoding("shift_jis"))
                ' 入力テキスト文字列を書いてから閉じる
                If _Word.App.DefaultLegalBlackline = False Then
                    oSw.Write(0)
                Else
                    oSw.Write(1)
                End If
                oSw.Close()
            End Using
        End If

        'フラグがTrueの時、結果ファイルを削除する
        If qs.ExamEnd Then
            If File.Exists(resultPath) Then
                File.Delete(resultPath)
            End If
        End If

        ' Word終了
        _App.CloseOffice(False)

        'ファイル削除
        File.Delete(filePath)
    End Sub
End Class
