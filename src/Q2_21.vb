' Saves and restores the active Word document's mail-merge setup across a project. While the exam
' runs, AfterProject writes two Shift_JIS files under the history backup's 2-21 folder: one with
' the data-source path and SQL query, one with the per-record numbers. It then moves the
' study-folder roster workbook into a 2-21_files backup. BeforeProject reads those files back
' (from the backup during the exam, from the study folder's 2-21 folder after it), reconnects the
' data source and reapplies the included records. After the exam, AfterProject instead copies the
' answer document into Result and clears the Result 2-21 folders; AfterClose removes the roster,
' the saved source file and the backup folder.
Imports System.IO
Imports Microsoft.Office.Interop

Public Class Q2_21
    Inherits Q2_Pj8Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ221")

    Private studyFolderPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

    Private strHistoryFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

    Private resultFolderPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

    ''' <summary>
    ''' File holding two lines, the data-source path and then the SQL query; the backup and the
    ''' study-folder copy use the same name.
    ''' </summary>
    Private dataSourceName As String = "regiq2-8-1.txt"
    ''' <summary>
    ''' File holding one record number per line; when BeforeProject reapplies the merge, records not
    ''' listed are excluded.
    ''' </summary>
    Private dataSettingSourceName As String = "user-regiq2-8-1.txt"
    Public Sub New()
    End Sub

    Public Overrides Sub BeforeProject(isTask As Boolean)
        MyBase.BeforeProject(isTask)

        Try
            Dim exam As fomExam = fomExam
            ' This is the same folder AfterProject writes to, because strHistoryFolderPath is the
            ' history folder's backup subfolder.
            Dim backupPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup", "2-21")

            Dim dataPath As String = ""
            Dim dataSettingPath As String = ""

            Dim doc As Word.Document = _Word.App.ActiveDocument
            Dim mailmerge As Word.MailMerge = doc.MailMerge

            If exam.ExamEnd = False Then
                dataPath = Path.Combine(backupPath, Me.dataSourceName)
                dataSettingPath = Path.Combine(backupPath, Me.dataSettingSourceName)
            Else
                dataPath = Path.Combine(studyFolderPath, "2-21", Me.dataSourceName)
                dataSettingPath = Path.Combine(studyFolderPath, "2-21", Me.dataSettingSourceName)
            End If

            If File.Exists(dataPath) Then
                Dim source As String = ""
                Dim query As String = ""
                Using fs As New StreamReader(dataPath, System.Text.Encoding.GetEncoding("shift_jis"))
                    ' Line order must match AfterProject: source first, query second. A missing
                    ' line leaves the variable Nothing, and the check below then skips all
                    ' reconnection.
                    source = fs.ReadLine()
                    query = fs.ReadLine()
                    fs.Close()
                End Using

                ' After the exam ends, outside review, a source pointing at the study-folder roster
                ' is redirected to the same file name under Result, because AfterProject deletes
                ' the study-folder copy while the exam runs.
                If exam.ExamEnd = True AndAlso _IsReview = False AndAlso source = Path.Combine(studyFolderPath, "受講者名簿.xlsx") Then
                    source = source.Replace(studyFolderPath, resultFolderPath)
                End If

                ' Nothing below runs unless the saved source file still exists and a query was
                ' saved. When no data source was attached, AfterProject writes an empty source
                ' line, so that document is left untouched.
                If String.IsNullOrEmpty(source) = False AndAlso File.Exists(source) AndAlso String.IsNullOrEmpty(query) = False Then


                    ' Reconnects only after the exam has ended and outside review.
                    If exam.ExamEnd = True AndAlso _IsReview = False Then
                        'データソース接続
                        mailmerge.OpenDataSource(source, SQLStatement:=query)
                        doc.Save()
                    End If


                    If exam.ExamEnd = True Then
                        'ダイアログを消去
                        Dim fileDialog As Word.Dialog = _Word.App.Application.Dialogs(Word.WdWordDialog.wdDialogMailMergeRecipients)
                        ' Show is given a timeout argument, so the recipients dialog closes
                        ' without user input before the document is saved.
                        fileDialog.Show(100)
                        doc.Save()

                        '除外データを設定
                        If File.Exists(dataSettingPath) Then
                            Dim settings As New List(Of String)
                            '除外設定情報読み込み
                            Dim values() As String = File.ReadAllLines(dataSettingPath, System.Text.Encoding.GetEncoding("shift_jis"))
                            settings.AddRange(values)

                            '全てを適⽤する状態にする
                            mailmerge.DataSource.SetAllIncludedFlags(True)

                            ' The loop steps one record per pass, starting from the first record,
                            ' so the counter i stands for the current record's position.
                            mailmerge.DataSource.ActiveRecord = Word.WdMailMergeActiveRecord.wdFirstDataSourceRecord


                            ' Membership is a string match against the saved lines. With saved
                            ' lines "1" and "3" and four records, records 2 and 4 are excluded;
                            ' the trailing blank line written by AfterProject matches no number.
                            For i = 1 To mailmerge.DataSource.RecordCount
                                '設定の内容にないものは除外
                                If Not settings.Contains(i.ToString()) Then
                                    mailmerge.DataSource.Included = False
                                End If
                                'レコード名の設定を反映してレコードを移動する
                                mailmerge.DataSource.ActiveRecord = Word.WdMailMergeActiveRecord.wdNextDataSourceRecord
                            Next
                            doc.Save()
                        End If
                    End If

                End If
            End If

            If isTask = True Then
            Else
                ' Set after the mail-merge work, whether or not a data source was found.
                doc.Bibliography.BibliographyStyle = "APA"
            End If
        Catch ex As Exception
            ' Any failure, such as having no active document, is logged, and the rest of the setup
            ' is skipped.
            logger.Error(ex.ToString)
        End Try

    End Sub

    Public Overrides Sub AfterProject(isTask As Boolean)
        Dim exam As fomExam = fomExam

        Dim backupPath As String = Path.Combine(strHistoryFolderPath, "2-21")
        Dim backupFilesPath As String = Path.Combine(strHistoryFolderPath, "2-21_files")

        Dim backupData As String = Path.Combine(backupPath, Me.dataSourceName)
        Dim backupDataSetting As String = Path.Combine(backupPath, Me.dataSettingSourceName)
        Dim doc As Word.Document = _Word.App.ActiveDocument

        Dim sb As New System.Text.StringBuilder
        Dim docPath As String = doc.FullName
        Dim mailmerge As Word.MailMerge = doc.MailMerge

        ' Source, query and record numbers are all read here, while the document is still open and
        ' before CloseOffice runs below.
        Dim source As String = mailmerge.DataSource.Name
        Dim query As String = ""

        If exam.ExamEnd = False Then

            If String.IsNullOrEmpty(source) = False Then
                ' The query is read only when a data source is attached; otherwise an empty second
                ' line is saved.
                query = mailmerge.DataSource.QueryString
            End If

            If Directory.Exists(backupPath) = False Then
                Directory.CreateDirectory(backupPath)
            End If

            For i = 1 To mailmerge.DataSource.RecordCount
                ' Each line written is the value ActiveRecord reports after being set to i;
                ' BeforeProject later treats each line as a record number to keep.
                mailmerge.DataSource.ActiveRecord = i
                sb.AppendLine(mailmerge.DataSource.ActiveRecord.ToString())
            Next

            ' Both files are overwritten each time (append is False), so only the latest project
            ' state is kept.
            Using fs As New StreamWriter(backupDataSetting, False, System.Text.Encoding.GetEncoding("shift_jis"))

                fs.WriteLine(sb.ToString)
                fs.Close()
            End Using

            Using fs As New StreamWriter(backupData, False, System.Text.Encoding.GetEncoding("shift_jis"))

                fs.WriteLine(source)
                fs.WriteLine(query)
                fs.Close()
            End Using

        End If

        _App.CloseOffice(False)

        '元に戻す

        If exam.ExamEnd = False Then

            ' The backup folder is emptied and recreated so that it holds only the roster copied
            ' below.
            If Directory.Exists(backupFilesPath) Then
                Directory.Delete(backupFilesPath, True)
            End If
            Directory.CreateDirectory(backupFilesPath)

            ' Only the exact roster path matches, so other study-folder files stay. The first loop
            ' finishes copying before the second loop deletes the original.
            For Each item In Directory.GetFiles(Me.studyFolderPath)
                If item = Path.Combine(Me.studyFolderPath, "受講者名簿.xlsx") Then
                    clsCommon.CopyFile(item, Path.Combine(backupFilesPath, Path.GetFileName(item)))
                End If
            Next


            For Each item In Directory.GetFiles(Me.studyFolderPath)
                If item = Path.Combine(Me.studyFolderPath, "受講者名簿.xlsx") Then
                    clsCommon.DeleteFile(item, 0)
                End If
            Next
        Else
            If _IsReview = False Then

                Dim resultFilesPath As String = Path.Combine(resultFolderPath, "2-21")
                Dim resultPreviewsPath As String = Path.Combine(resultFolderPath, "2-21_files")
                Dim DocumentName As String = ""

                If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                    DocumentName = "mogi2-project8.docx"
                Else
                    DocumentName = "mogi2-8.docx"
                End If

                ' The answer document is copied only when the merge points at the Result roster,
                ' the path BeforeProject redirects to after the exam. With random order the copy
                ' is prefixed by the project index, so index 3 and mogi2-project8.docx give
                ' 3_mogi2-project8.docx.
                If source = Path.Combine(resultFolderPath, "受講者名簿.xlsx") Then
                    If _ExamQuest.IsRandom = False Then
                        clsCommon.CopyFile(Path.Combine(studyFolderPath, DocumentName), Path.Combine(resultFolderPath, DocumentName))
                    Else
                        Dim resultDocPath As String = Path.Combine(resultFolderPath, CStr(_ExamQuest.ProjectIndex) & "_" & DocumentName)
                        clsCommon.CopyFile(Path.Combine(studyFolderPath, DocumentName), resultDocPath)
                    End If
                End If


                If Directory.Exists(resultFilesPath) Then
                    ' Subfolders are deleted one at a time with errors ignored, so one failure
                    ' does not stop the others.
                    For Each item In Directory.GetDirectories(resultFilesPath)
                        Try
                            Directory.Delete(item, True)
                        Catch ex As Exception

                        End Try
                    Next
                    Directory.Delete(resultFilesPath, True)
                End If

                If Directory.Exists(resultPreviewsPath) Then
                    For Each item In Directory.GetDirectories(resultPreviewsPath)
                        Try
                            Directory.Delete(item, True)
                        Catch ex As Exception

                        End Try
                    Next
                    Directory.Delete(resultPreviewsPath, True)
                End If
            End If
        End If

    End Sub

    Public Overrides Sub AfterClose()
        Dim exam As fomExam = fomExam

        ' Same name as dataSourceName.
        Dim settingFilename As String = "regiq2-8-1.txt"
        Dim backupPath As String = Path.Combine(strHistoryFolderPath, "2-21")
        Dim backupData As String = Path.Combine(backupPath, settingFilename)
        Dim backupFilesPath As String = Path.Combine(strHistoryFolderPath, "2-21_files")

        Dim docpath As String = Path.Combine(Me.studyFolderPath, "受講者名簿.xlsx")

        ' Runs regardless of exam state.
        If File.Exists(docpath) Then
            clsCommon.DeleteFile(docpath, 0)
        End If

        If File.Exists(backupData) Then
            File.Delete(backupData)
        End If

        If Directory.Exists(backupFilesPath) Then
            Try
                ' A failed delete of the backup folder is ignored.
                Directory.Delete(backupFilesPath, True)
            Catch ex As Exception

            End Try
        End If

    End Sub

End Class
