' Prepares and tidies the files for a mail merge question whose letter template, roster workbook
' and Normal.dotm are reset around each attempt. BeforeProject places the letter template in the
' study folder and, after the exam, reattaches the saved mail merge data source from a two-line
' record file. AfterProject reads the active document's data source before closing Office and
' swaps Normal.dotm between the history backups and Word's templates folder. For non-task runs it
' also writes that record, moves or resets the roster, and clears the Result subfolders.
' AfterClose restores Normal.dotm and removes the letter template and the saved files; the record
' AfterProject writes is the one BeforeProject reads back.
Imports System.IO
Imports log4net
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop

Public Class Q1_10
    Inherits Q1_Pj3Base

    Private logger As ILog = LogManager.GetLogger("LQ110")
    ''' <summary>
    ''' Study folder on the desktop; the letter template, the roster and the post-exam 1-10 and 1-13
    ''' paths are all built from it.
    ''' </summary>
    Private path As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    ''' <summary>
    ''' History backup folder that holds the 1-10, 1-10_Answer, 1-13 and 1-13_files subfolders used
    ''' by this class.
    ''' </summary>
    Private strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    ''' <summary>
    ''' Result folder beside the study folder, which receives the roster copy and the graded
    ''' document after the exam.
    ''' </summary>
    Private resultFolderPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
    Private resoucesPath = clsMosBase.GetResourcesFolderPath(1)

    Public Sub New()

    End Sub

    Public Overrides Sub BeforeProject(isTask As Boolean)
        ' Base setup runs first; the extra steps below apply only when isTask is false.
        MyBase.BeforeProject(isTask)
        If Not isTask Then
            Dim exam = fomExam
            Dim backupPath As String = ""
            Dim backup = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup", "1-13")
            Dim reconfig = "record1-3-4.txt"

            Dim doc = _Word.App.ActiveDocument
            Dim mail As Word.MailMerge = doc.MailMerge
            ' 顧客データの情報取得
            Dim letterTemplate = "学校レタースタイルテンプレート.dotx"
            Dim letterFilePath = System.IO.Path.Combine(path, letterTemplate)
            Dim letterSampleTemplate = System.IO.Path.Combine(resoucesPath, letterTemplate)
            ' -  テンプレートを開く（sotuppath\学校レタースタイルテンプレート.dotx）
            If (Not File.Exists(letterFilePath)) Then
                ' 用紙のコピー
                Call clsCommon.CopyFile(letterSampleTemplate, letterFilePath)
            End If
            '差込を元に戻す
            If Not exam.ExamEnd Then
                ' During the exam the record comes from the history backup that AfterProject
                ' writes; after the exam it is read from a 1-13 folder inside the study folder.
                backupPath = System.IO.Path.Combine(backup, reconfig)
            Else
                backupPath = System.IO.Path.Combine(path, "1-13", reconfig)
            End If
            If File.Exists(backupPath) Then
                Dim dataFile As String = ""
                Dim dataId As String = ""

                ' The record holds the data source path on line one and its query string on line
                ' two, in Shift_JIS as AfterProject writes them; a short file leaves the missing
                ' values as Nothing, which the checks below reject.
                Using sr As New System.IO.StreamReader(backupPath, System.Text.Encoding.GetEncoding("shift_jis"))
                    dataFile = sr.ReadLine()
                    dataId = sr.ReadLine()
                    sr.Close()
                End Using
                ' AfterProject deletes the study-folder roster and copies a fresh one to Result,
                ' so after the exam, outside review, that path is redirected to the Result copy
                ' before its existence is checked.
                If exam.ExamEnd AndAlso Not _IsReview AndAlso dataFile = System.IO.Path.Combine(path, "1年1組名簿.xlsx") Then
                    dataFile = dataFile.Replace(path, resultFolderPath)
                End If
                ' Reattachment needs a non-empty path that exists on disk and a non-empty query
                ' string.
                If (Not String.IsNullOrEmpty(dataFile) AndAlso File.Exists(dataFile) AndAlso Not String.IsNullOrEmpty(dataId)) Then
                    If exam.ExamEnd AndAlso Not _IsReview Then
                        ' The query string is passed as the thirteenth argument, Word's
                        ' SQLStatement, so the same record selection is restored; the document is
                        ' then saved so the link is kept.
                        mail.OpenDataSource(dataFile, , , , , , , , , , , , dataId)
                        Call doc.Save()
                    End If
                End If
            End If
        End If
    End Sub
    Public Overrides Sub AfterProject(isTask As Boolean)
        Dim exam = fomExam
        Dim NormalDotmFilePath = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        Dim resultNormalDotmFilePath = System.IO.Path.Combine(resultFolderPath, "1-10")
        Dim resultAnswerNormalDotmFilePath = System.IO.Path.Combine(resultFolderPath, "1-10_Answer")
        Dim normalDotmHistoryFolderPath As String = System.IO.Path.Combine(strHistoryFolderPath, "1-10")
        Dim normalDotmAnswerHistoryFolderPath As String = System.IO.Path.Combine(strHistoryFolderPath, "1-10_Answer")
        Dim normalDotmFileBackupPath As String = ""

        Dim doc = _Word.App.ActiveDocument
        Dim sb = New System.Text.StringBuilder()

        Dim filename = doc.FullName
        Dim mail As Word.MailMerge = doc.MailMerge
        ' Data source name and query are read while the document is still open, because Office is
        ' closed a few lines below.
        Dim activeDSName As String = mail.DataSource.Name
        Dim activeDSIdName As String = ""

        ' The query string is kept only during the exam and only when a data source is attached;
        ' otherwise it stays empty.
        If Not exam.ExamEnd Then
            If (Not String.IsNullOrEmpty(activeDSName)) Then
                activeDSIdName = mail.DataSource.QueryString
            End If
        End If
        _App.CloseOffice(False)

        ' During the exam the candidate's Normal.dotm is kept in 1-10_Answer and the pre-question
        ' copy from history 1-10 is restored over it; after the exam the restore source is the
        ' 1-10 folder in the study folder.
        If Not exam.ExamEnd Then
            '復元
            If File.Exists(NormalDotmFilePath) Then
                Call clsCommon.CopyFile(NormalDotmFilePath, System.IO.Path.Combine(normalDotmAnswerHistoryFolderPath, "Normal.dotm"))
            End If
            normalDotmFileBackupPath = System.IO.Path.Combine(normalDotmHistoryFolderPath, "Normal.dotm")
        Else
            normalDotmFileBackupPath = System.IO.Path.Combine(path, "1-10\Normal.dotm")
        End If
        If File.Exists(normalDotmFileBackupPath) Then
            Call clsCommon.CopyFile(normalDotmFileBackupPath, NormalDotmFilePath)
        End If
        ' After the exam, all four 1-10 backup and result folders are removed along with their
        ' contents.
        If exam.ExamEnd Then

            If Directory.Exists(normalDotmHistoryFolderPath) Then
                Directory.Delete(normalDotmHistoryFolderPath, True)
            End If

            If Directory.Exists(normalDotmAnswerHistoryFolderPath) Then
                Directory.Delete(normalDotmAnswerHistoryFolderPath, True)
            End If
            If Directory.Exists(resultNormalDotmFilePath) Then
                Directory.Delete(resultNormalDotmFilePath, True)
            End If
            If Directory.Exists(resultAnswerNormalDotmFilePath) Then
                Directory.Delete(resultAnswerNormalDotmFilePath, True)
            End If
        End If

        ' Non-task runs also reset the letter template, the merge record and the roster.
        If Not isTask Then

            Dim resourcesFolderPath As String = clsMosBase.GetResourcesFolderPath(1)
            Dim letterTemplate = "学校レタースタイルテンプレート.dotx"
            Dim listFile = "1年1組名簿.xlsx"
            Dim letterFilePath = System.IO.Path.Combine(path, letterTemplate)
            Dim listFilePath = System.IO.Path.Combine(path, listFile)
            Dim reconfig = "record1-3-4.txt"
            Dim historyFilePath = System.IO.Path.Combine(strHistoryFolderPath, "1-13")
            Dim historyFilesPath = System.IO.Path.Combine(strHistoryFolderPath, "1-13_files")
            Dim historyFile = System.IO.Path.Combine(historyFilePath, reconfig)

            ' テンプレートを消してしまう
            If File.Exists(letterFilePath) Then
                Call clsCommon.DeleteFile(letterFilePath, 0)
            End If

            '差込ファイル・ファイルID保存
            If Not exam.ExamEnd Then
                ' 差込の情報ファイルを残したいのでディレクトリは作っておく
                If (Not Directory.Exists(historyFilePath)) Then
                    Directory.CreateDirectory(historyFilePath)
                End If
                ' Overwrites the record with two lines, the name and then the query string, which
                ' is the layout BeforeProject reads; an empty name gives an empty first line.
                Using sw As New StreamWriter(historyFile, False, System.Text.Encoding.GetEncoding("shift_jis"))
                    '差込ファイル・ファイルID保存
                    sw.WriteLine(activeDSName)
                    sw.WriteLine(activeDSIdName)
                    sw.Close()
                End Using

                ' 1-13_files is recreated empty each time, so it holds only the roster saved
                ' below.
                If Directory.Exists(historyFilesPath) Then
                    Directory.Delete(historyFilesPath, True)
                End If
                Directory.CreateDirectory(historyFilesPath)

                ' result フォルダがいっぱいになるので試験開始時点でコピー
                For Each sourceFile As String In Directory.GetFiles(path)
                    If (sourceFile = activeDSName) AndAlso (activeDSName = System.IO.Path.Combine(path, "1年1組名簿.xlsx")) Then
                        ' 転送先ファイルがすでに存在している場合、上書き
                        Call clsCommon.CopyFile(sourceFile, System.IO.Path.Combine(historyFilesPath, System.IO.Path.GetFileName(sourceFile)))
                    End If
                Next
                ' すでにコピー済みの Data Source 用ファイルを削除する
                For Each sourceFile As String In Directory.GetFiles(path)
                    If (sourceFile = activeDSName) AndAlso (activeDSName = System.IO.Path.Combine(path, "1年1組名簿.xlsx")) Then
                        ' ファイル削除
                        Call clsCommon.DeleteFile(sourceFile, 0)
                    End If
                Next
            ElseIf ((exam.ExamEnd) AndAlso (Not _IsReview)) Then
                Dim resultExamNum = "1-13"
                Dim resultExamNumPath = System.IO.Path.Combine(resultFolderPath, resultExamNum)
                Dim resultExamNumFilesPath = System.IO.Path.Combine(resultFolderPath, "1-13_files")
                Dim srcFileName As String = ""
                If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                    srcFileName = "mogi1-project3.docx"
                Else
                    srcFileName = "mogi1-13.docx"
                End If

                ' The graded document is copied into Result only when the merge points at the
                ' Result roster; for random question order the ProjectIndex is prefixed, so index
                ' 2 gives "2_mogi1-project3.docx".
                If activeDSName = System.IO.Path.Combine(resultFolderPath, "1年1組名簿.xlsx") Then
                    If Not _ExamQuest.IsRandom Then
                        Call clsCommon.CopyFile(System.IO.Path.Combine(path, srcFileName), System.IO.Path.Combine(resultFolderPath, srcFileName))
                    Else
                        Dim destsrcFileName = System.IO.Path.Combine(resultFolderPath, $"{_ExamQuest.ProjectIndex}_" & srcFileName)
                        Call clsCommon.CopyFile(System.IO.Path.Combine(path, srcFileName), destsrcFileName)
                    End If
                End If

                ' Subfolders are deleted one by one with their errors ignored, then the folder
                ' itself is removed.
                If Directory.Exists(resultExamNumPath) Then
                    For Each f As String In System.IO.Directory.GetDirectories(resultExamNumPath)
                        Try
                            Directory.Delete(f, True)
                        Catch ex As Exception

                        End Try
                    Next

                    Directory.Delete(resultExamNumPath, True)
                End If
                If Directory.Exists(resultExamNumFilesPath) Then
                    For Each f As String In System.IO.Directory.GetDirectories(resultExamNumFilesPath)
                        Try
                            Directory.Delete(f, True)
                        Catch ex As Exception

                        End Try
                    Next

                    Directory.Delete(resultExamNumFilesPath, True)
                End If


                Dim destResultFolderPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
                Dim listFileSrc As String = "1年1組名簿.xlsx"
                Dim listDestFilePath As String = System.IO.Path.Combine(destResultFolderPath, listFileSrc)
                Dim listSrcFilePath As String = System.IO.Path.Combine(resourcesFolderPath, listFileSrc)
                ' A fresh roster from resources replaces the one in Result, but only if the
                ' resource copy exists.
                If File.Exists(listSrcFilePath) Then
                    Call clsCommon.CopyFile(listSrcFilePath, listDestFilePath)
                End If
            End If
            ' The study folder roster is removed in every non-task run, after any copy above has
            ' finished.
            If File.Exists(listFilePath) Then
                Call clsCommon.DeleteFile(listFilePath, 0)
            End If
        End If


    End Sub


    Public Overrides Sub AfterClose()
        ' Base cleanup runs first, then Normal.dotm and the letter template are reset.
        MyBase.AfterClose()
        Dim NormalDotmFilePath = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        Dim normalDotmHistoryFolderPath As String = System.IO.Path.Combine(strHistoryFolderPath, "1-10")
        Dim normalDotmAnswerHistoryFolderPath As String = System.IO.Path.Combine(strHistoryFolderPath, "1-10_Answer")

        ' The saved answer Normal.dotm is discarded, and the pre-question backup from history 1-10
        ' is copied back over Word's Normal.dotm.
        If File.Exists(System.IO.Path.Combine(normalDotmAnswerHistoryFolderPath, "Normal.dotm")) Then

            Call clsCommon.DeleteFile(System.IO.Path.Combine(normalDotmAnswerHistoryFolderPath, "Normal.dotm"), 0)
        End If

        If File.Exists(System.IO.Path.Combine(normalDotmHistoryFolderPath, "Normal.dotm")) Then
            Call clsCommon.CopyFile(System.IO.Path.Combine(normalDotmHistoryFolderPath, "Normal.dotm"), NormalDotmFilePath)
        End If

        Dim letterTemplate = "学校レタースタイルテンプレート.dotx"
        Dim letterFilePath = System.IO.Path.Combine(path, letterTemplate)

        ' テンプレートを消してしまう
        If File.Exists(letterFilePath) Then
            Call clsCommon.DeleteFile(letterFilePath, 0)
        End If


        ' Roster, record file and 1-13_files are removed only when not reviewing or when reviewing
        ' a whole project; errors while deleting the folder are ignored.
        If fomExam.ReviewMode = fomExam.ReviewModes.None OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
            Dim reconfig = "record1-3-4.txt"
            Dim historyFilePath = System.IO.Path.Combine(strHistoryFolderPath, "1-13")
            Dim historyFile = System.IO.Path.Combine(historyFilePath, reconfig)
            Dim resultFileListPath = System.IO.Path.Combine(path, "1年1組名簿.xlsx")
            Dim resultFilesPath = System.IO.Path.Combine(strHistoryFolderPath, "1-13_files")
            ' 名簿コピーファイル削除
            If File.Exists(resultFileListPath) Then
                Call clsCommon.DeleteFile(resultFileListPath, 0)
            End If

            If File.Exists(historyFile) Then
                Call clsCommon.DeleteFile(historyFile, 0)
            End If
            If Directory.Exists(resultFilesPath) Then
                Try
                    Directory.Delete(resultFilesPath, True)
                Catch ex As Exception

                End Try
            End If

        End If
    End Sub

End Class
