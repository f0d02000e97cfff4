' Grades a Word track-changes task on a fixed exam document: Word's DefaultLegalBlackline setting,
' that tracking is off, and three specific revisions. AfterProject saves DefaultLegalBlackline as
' 0 or 1 in a Shift_JIS record under backup. While the exam runs it also backs the document up and
' removes it and the answer file from the study folder. BeforeProject reopens the document and
' restores the setting from that record, or from the study folder's record once the exam has
' ended. AfterClose deletes the document, its backup, the answer file and the record.
Imports System.IO
Imports Microsoft.Office.Interop

Public Class Q5_06
    Inherits Q5_Pj3Base

    Dim logger As log4net.ILog = log4net.LogManager.GetLogger("LQ506")

    ''' <summary>
    ''' No handler wraps this method, so errors from the base call, the record read or opening the
    ''' file reach the caller.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)

        MyBase.BeforeProject(isTask)
        '手順1
        Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim backupFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim fileName As String = ""
        Dim legal As String = ""
        Dim mainForm As fomExam = My.Forms.fomExam
        Dim DefaultLegalBlackline As Boolean = True

        ' Both branches open the same study-folder document; only the record's location differs,
        ' and after the exam IsReset is also cleared.
        If mainForm.ExamEnd = False Then
            legal = IO.Path.Combine(backupFolderPath, "regiq5-3-1.txt")
            fileName = IO.Path.Combine(path, "2024年10月1日第1期登録受付開始.docx")
        Else
            My.Forms.fomExam.IsReset = False
            legal = IO.Path.Combine(path, "regiq5-3-1.txt")
            fileName = IO.Path.Combine(path, "2024年10月1日第1期登録受付開始.docx")
        End If
        '採点中の場合
        If File.Exists(legal) Then
            Using sr As New StreamReader(legal, System.Text.Encoding.GetEncoding("shift_jis"))
                Dim status As String = sr.ReadToEnd()
                ' Val reads the leading number, so "1" gives True while "0", an empty record or
                ' non-numeric text give False.
                If Val(status) = 0 Then
                    DefaultLegalBlackline = False
                Else
                    DefaultLegalBlackline = True
                End If
                sr.Close()
            End Using
        End If

        If File.Exists(fileName) Then
            _App.OpenFile(fileName)
            ' With no record the setting is forced to False; either way it is applied only when
            ' the document exists and was opened.
            If File.Exists(legal) Then
                _Word.App.DefaultLegalBlackline = DefaultLegalBlackline
            Else
                '採点時
                _Word.App.DefaultLegalBlackline = False
            End If

        End If

        ' Recent-file display is turned off whether or not the document existed.
        _Word.App.DisplayRecentFiles = False

    End Sub


    ''' <summary>
    ''' 次のプロジェクトへ移る前に行う処理
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub AfterProject(isTask As Boolean)
        Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim resoucesPath As String = clsMosBase.GetResourcesFolderPath(5)
        Dim historyPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim fileName As String = "2024年10月1日第1期登録受付開始.docx"
        Dim source As String = IO.Path.Combine(path, fileName)
        Dim bakSource As String = IO.Path.Combine(historyPath, fileName)
        Dim answerFile As String = IO.Path.Combine(path, "案内状（武田修正）.docx")
        Dim legalFileName As String = "regiq5-3-1.txt"
        Dim mainForm As fomExam = My.Forms.fomExam

        ' This is the record BeforeProject reads during the exam, and it must be written before
        ' CloseOffice because the setting is read from the running Word.
        If mainForm.ExamEnd = False Then
            ' The file is overwritten and holds a single digit with no line break.
            Using sw As New StreamWriter(IO.Path.Combine(historyPath, legalFileName), False, System.Text.Encoding.GetEncoding("shift_jis"))
                'ファイルに書き込む
                If _Word.App.DefaultLegalBlackline = False Then
                    sw.Write(0)
                Else
                    sw.Write(1)
                End If
                sw.Close()
            End Using
        Else
            '採点中の場合
            Dim resultFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
            ' After the exam only the Result copy of the record is removed; the study-folder
            ' record that BeforeProject reads stays.
            Dim resultLegalFilePath As String = IO.Path.Combine(resultFolderPath, legalFileName)
            If mainForm.ExamEnd Then
                If System.IO.File.Exists(resultLegalFilePath) Then
                    clsCommon.DeleteFile(resultLegalFilePath, 0)
                End If

            End If
        End If

        '閉じる
        Me._App.CloseOffice(False)

        ' While the exam runs the document is copied to backup before it and the answer file are
        ' deleted from the study folder.
        If mainForm.ExamEnd = False Then

            If File.Exists(source) Then
                clsCommon.CopyFile(source, bakSource)
            End If


            '次の問題でも使用する場合があるため保存を行った後に削除を行う
            If File.Exists(source) Then
                clsCommon.DeleteFile(source, 0)
            End If

            '次の問題でも使用する場合があるため保存を行った後に削除を行う
            If File.Exists(answerFile) Then
                clsCommon.DeleteFile(answerFile, 0)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Deletes with no review or question checks and drops every error, so one failing delete skips
    ''' those after it.
    ''' </summary>
    Public Overrides Sub AfterClose()

        Const fileName = "2024年10月1日第1期登録受付開始.docx"
        Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim historyPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

        Try
            Dim answerFile As String = IO.Path.Combine(path, "案内状（武田修正）.docx")
            If System.IO.File.Exists(answerFile) Then
                clsCommon.DeleteFile(answerFile, 0)
            End If
            Dim source As String = IO.Path.Combine(path, fileName)
            Dim bakSource As String = IO.Path.Combine(historyPath, fileName)

            If System.IO.File.Exists(source) Then
                clsCommon.DeleteFile(source, 0)
            End If

            If System.IO.File.Exists(bakSource) Then
                clsCommon.DeleteFile(bakSource, 0)
            End If

            If System.IO.File.Exists(System.IO.Path.Combine(historyPath, "regiq5-3-1.txt")) Then
                clsCommon.DeleteFile(System.IO.Path.Combine(historyPath, "regiq5-3-1.txt"), 0)
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Reopens the study-folder document from disk and grades Word's DefaultLegalBlackline, the
    ''' document's tracking flag and its revisions; a missing file returns False directly through
    ''' Exit Function.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean

        Dim result As New clsResult
        logger.Info("QE01")

        Try
            Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim filePath As String = ""
            Dim fileName As String = "2024年10月1日第1期登録受付開始.docx"
            filePath = IO.Path.Combine(path, fileName)


            If Not IO.File.Exists(filePath) Then
                result.AddResult(False)
                Exit Function
            End If

            'サンプルブックを開く
            Me._App.OpenFile(filePath)

            Dim doc As Word.Document = _Word.App.ActiveDocument

            '校閲内の吹き出し箇所を挿入時の色で表示
            '文字列（色付き）を文字列（右寄せ）に書式設定し、さらに題名のスタイルを適用
            'コメントは前の文字列が削除され、その文字列を復元

            result.AddResult(_Word.App.DefaultLegalBlackline = False)
            result.AddResult(doc.TrackRevisions = False)
            _Word.App.ActiveWindow.ActivePane.View.Type = Word.WdViewType.wdPrintView

            ' Exactly three revisions are required; any other count is one failed check, and the
            ' three are matched by position.
            If _Word.App.ActiveDocument.Revisions.Count = 3 Then
                Dim revision As Word.Revision
                Dim revisionCount = doc.Revisions.Count
                Dim i As Integer
                For i = 1 To revisionCount
                    revision = doc.Revisions(i)

                    'No1
                    '色付き文字を右寄せ
                    Select Case i
                        Case 1
                            ' Revision 1 must be a plain insertion of the expected text with an
                            ' empty format description.
                            result.AddResult(revision.Type = Word.WdRevisionType.wdRevisionInsert)
                            result.AddResult(revision.FormatDescription = "")
                            result.AddResult(revision.Range.Text = "2024年10月1日第1期登録受付開始")

                        ' Revision 2 must be a paragraph-property change described as centered
                        ' alignment, covering the same text plus its paragraph mark Chr(13).
                        Case 2
                            'No.1　挿入の色を変更
                            result.AddResult(revision.Type = Word.WdRevisionType.wdRevisionParagraphProperty)
                            result.AddResult(revision.FormatDescription = "書式変更: 中央揃え")
                            result.AddResult(revision.Range.Text = "2024年10月1日第1期登録受付開始" & Chr(13))

                        Case 3
                            ' Revision 3 must be a character-property change (16 pt, wavy
                            ' underline, Accent 2 color) whose range is only a paragraph mark.
                            result.AddResult(revision.Type = Word.WdRevisionType.wdRevisionProperty)
                            result.AddResult(revision.FormatDescription = "書式を変更: フォント : 16 pt, 波線の下線, フォントの色 : アクセント 2")
                            result.AddResult(revision.Range.Text = Chr(13))

                    End Select

                Next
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
