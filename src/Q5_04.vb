' Reattaches and grades the Word mail-merge data source, the workbook 顧客名簿.xlsx in the study
' folder. While the exam runs, AfterProject writes the active document's data source path and
' query to a two-line Shift_JIS record under backup\5-04. It then closes Office and moves the
' workbook into backup\5-04_files. BeforeProject reads that record back, from the study folder's
' 5-04 folder once the exam has ended, and reattaches the source to the active document. After the
' exam, AfterProject copies the graded document into Result and clears Result's 5-04 folders, and
' AfterClose deletes the workbook copies, the record and the backup folder.
Imports System.IO
Imports System.Reflection
Imports Microsoft.Office.Interop

Public Class Q5_04
    Inherits Q5_Pj1Base

    Dim logger As log4net.ILog = log4net.LogManager.GetLogger("LQ504")
    ''' <summary>
    ''' The study folder holds the workbook and the graded documents, and after the exam its 5-04
    ''' subfolder holds the record.
    ''' </summary>
    Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    ''' <summary>
    ''' Backup root shared by the record in 5-04 and the workbook copy in 5-04_files; AfterProject
    ''' fills both and AfterClose empties them.
    ''' </summary>
    Dim strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    Dim resoucesPath As String = clsMosBase.GetResourcesFolderPath(5)
    ''' <summary>
    ''' Result folder is used only after the exam: Mark looks for the workbook here outside review,
    ''' and AfterProject copies the graded document in and clears its 5-04 folders.
    ''' </summary>
    Dim resultFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
    Dim quickStylePath As String = clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice)
    Dim docThemePath As String = clsMos.GetDocumentThemesPath(clsCommon.IsStoreOffice)

    Dim dataSourceName As String = "record5-1-4.txt"

    ''' <summary>
    ''' Runs the base setup first, then, for a task, rebuilds the mail-merge link on the active
    ''' document from the record AfterProject wrote; any exception, including one from the base
    ''' call, is only logged.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)
            Dim mainForm As fomExam = My.Forms.fomExam

            Select Case mainForm.ExamType
                Case Else
                    'タスク
                    If isTask Then
                        Dim historyFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup", "5-04")
                        Dim historyFilePath As String = ""
                        Dim dataSourceFile As String = "record5-1-4.txt"

                        ' During the exam the record comes from backup\5-04; after it ends it is
                        ' read from <study folder>\5-04\record5-1-4.txt.
                        If mainForm.ExamEnd = False Then
                            historyFilePath = IO.Path.Combine(historyFolderPath, dataSourceFile)
                        Else
                            '終了後
                            historyFilePath = IO.Path.Combine(path, "5-04", dataSourceFile)
                        End If
                        'データソース関連記録ファイル
                        If IO.File.Exists(historyFilePath) Then
                            Dim sr As StreamReader
                            ' The record has the shape AfterProject writes: line one is the data
                            ' source path, line two the query string; a missing line makes
                            ' ReadLine return Nothing, which the emptiness checks below treat as
                            ' empty.
                            sr = New StreamReader(historyFilePath, System.Text.Encoding.GetEncoding("shift_jis"))

                            Dim dataSourceFilePath = sr.ReadLine()
                            Dim Query As String = sr.ReadLine()
                            sr.Close()

                            '採点時
                            ' While grading, the study-folder workbook is redirected to its copy
                            ' in Result before its existence is checked, so <study
                            ' folder>\顧客名簿.xlsx becomes <Result>\顧客名簿.xlsx. Any other
                            ' recorded path is used unchanged.
                            If mainForm.ExamEnd AndAlso Not _IsReview AndAlso dataSourceFilePath = IO.Path.Combine(path, "顧客名簿.xlsx") Then
                                dataSourceFilePath = dataSourceFilePath.Replace(path, resultFolderPath)
                            End If
                            ' An empty path (no source was attached), a workbook no longer on disk
                            ' or an empty query each leave the document unlinked and unsaved.
                            If _
                                Not String.IsNullOrEmpty(dataSourceFilePath) AndAlso
                                IO.File.Exists(dataSourceFilePath) AndAlso
                                Not String.IsNullOrEmpty(Query) _
                            Then
                                ' Only the path and SQLStatement are supplied; every other
                                ' argument is Missing.Value, so Word applies its defaults.
                                With _Word.App.ActiveDocument.MailMerge

                                    .OpenDataSource(dataSourceFilePath,
                                                    ConfirmConversions:=Missing.Value,
                                                    ReadOnly:=Missing.Value,
                                                    LinkToSource:=Missing.Value,
                                                    AddToRecentFiles:=Missing.Value,
                                                    PasswordDocument:=Missing.Value,
                                                    PasswordTemplate:=Missing.Value,
                                                    Revert:=Missing.Value,
                                                    WritePasswordDocument:=Missing.Value,
                                                    WritePasswordTemplate:=Missing.Value,
                                                    Connection:=Missing.Value,
                                                    SQLStatement:=Query,
                                                    SQLStatement1:=Missing.Value,
                                                    OpenExclusive:=Missing.Value
                                                    )
                                End With
                                Me._App.SaveFile()
                            End If

                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Errors are swallowed after logging, so the caller cannot tell whether reattachment
            ' happened.
            logger.Error(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' 次のプロジェクトへ移る前に行う処理
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub AfterProject(isTask As Boolean)
        ' For a task the order is fixed: read the data source from the open document, write the
        ' record while the exam runs, close Office, then move or delete files.
        Try
            Dim mainForm As fomExam = My.Forms.fomExam

            Select Case mainForm.ExamType
                Case Else
                    'タスク
                    If isTask Then
                        Dim historyFolderPath As String = IO.Path.Combine(strHistoryFolderPath, "5-04")
                        Dim historyFolderPath_files As String = IO.Path.Combine(strHistoryFolderPath, "5-04_files")

                        Dim dataSourceFile As String = "record5-1-4.txt"
                        Dim historyFilePath As String = IO.Path.Combine(historyFolderPath, dataSourceFile)

                        ' Name and query come from the still-open active document, so they must be
                        ' read before CloseOffice below.
                        Dim doc As Word.Document = _Word.App.ActiveDocument
                        Dim mailmerge As Word.MailMerge = doc.MailMerge
                        Dim dataSourceFilePath As String = mailmerge.DataSource.Name
                        Dim Query As String = ""

                        ' When the name is empty the query is not read and both record lines are
                        ' written empty, which BeforeProject's checks then skip.
                        If mainForm.ExamEnd = False Then
                            If Not String.IsNullOrEmpty(dataSourceFilePath) Then
                                Query = mailmerge.DataSource.QueryString
                            End If

                            'データソース関連記録
                            If Not System.IO.Directory.Exists(historyFolderPath) Then
                                System.IO.Directory.CreateDirectory(historyFolderPath)
                            End If
                            ' Append is False, so each run replaces the previous record instead of
                            ' adding lines.
                            Using sw As New StreamWriter(historyFilePath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                                sw.WriteLine(dataSourceFilePath)
                                sw.WriteLine(Query)
                                sw.Close()
                            End Using
                        Else

                        End If

                        '閉じる
                        Me._App.CloseOffice(False)

                        ' During the exam 5-04_files is emptied by deleting and recreating it, and
                        ' the workbook is copied in before the study-folder file is deleted.
                        If mainForm.ExamEnd = False Then
                            '「backup」フォルダに「5-04_files」フォルダを作成する
                            If Not System.IO.Directory.Exists(historyFolderPath_files) Then
                                System.IO.Directory.CreateDirectory(historyFolderPath_files)
                            Else
                                System.IO.Directory.Delete(historyFolderPath_files, True)
                                System.IO.Directory.CreateDirectory(historyFolderPath_files)
                            End If

                            If System.IO.File.Exists(System.IO.Path.Combine(path, "顧客名簿.xlsx")) = True Then
                                clsCommon.CopyFile(System.IO.Path.Combine(path, "顧客名簿.xlsx"), System.IO.Path.Combine(historyFolderPath_files, "顧客名簿.xlsx"))
                                clsCommon.DeleteFile(System.IO.Path.Combine(path, "顧客名簿.xlsx"), 0)
                            End If

                        Else

                            'Result/5-04フォルダ、5-04_filesフォルダを削除する
                            Dim resultFolderPath_504 As String = IO.Path.Combine(resultFolderPath, "5-04")
                            Dim resultFolderPath_files As String = IO.Path.Combine(resultFolderPath, "5-04_files")
                            Dim fileName As String = ""


                            ' Outside review, or in whole-project review, the graded file is the
                            ' project document; reviewing the single question uses the question
                            ' document.
                            If _IsReview = False OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                                fileName = "mogi5-project1.docx"
                            Else
                                fileName = "mogi5-04.docx"
                            End If

                            ' The graded document is copied only when the merge points at the
                            ' Result workbook, which is what BeforeProject's redirection produces
                            ' while grading.
                            If dataSourceFilePath = IO.Path.Combine(resultFolderPath, "顧客名簿.xlsx") Then
                                ' A fixed-order run keeps the plain name; a random-order run
                                ' prefixes the project index, e.g. index 3 outside review gives
                                ' 3_mogi5-project1.docx.
                                If _ExamQuest.IsRandom = False Then
                                    clsCommon.CopyFile(IO.Path.Combine(path, fileName), IO.Path.Combine(resultFolderPath, fileName))
                                Else
                                    'ランダムの場合、元ファイルのまま、コピー
                                    Dim newFile As String = IO.Path.Combine(resultFolderPath, _ExamQuest.ProjectIndex & "_" & fileName)
                                    clsCommon.CopyFile(IO.Path.Combine(path, fileName), newFile)
                                End If
                            End If
                            ' Subfolders are deleted one by one with their errors ignored, then
                            ' the folder itself is removed recursively; only that final delete can
                            ' still throw.
                            If Directory.Exists(resultFolderPath_504) Then
                                Dim dirs = Directory.GetDirectories(resultFolderPath_504)

                                For Each d In dirs
                                    Try
                                        Directory.Delete(d, True)
                                    Catch ex As Exception
                                    End Try
                                Next
                                Directory.Delete(resultFolderPath_504, True)
                            End If
                            If Directory.Exists(resultFolderPath_files) Then
                                Dim dirs = Directory.GetDirectories(resultFolderPath_files)

                                For Each d In dirs
                                    Try
                                        Directory.Delete(d, True)
                                    Catch ex As Exception
                                    End Try
                                Next
                                Directory.Delete(resultFolderPath_files, True)
                            End If

                        End If
                    End If
            End Select
            ' Reached only if nothing above throws. An exception anywhere earlier is logged and
            ' also skips this base step.
            MyBase.AfterProject(isTask)
        Catch ex As Exception
            logger.Error(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the base close first, then removes this task's leftovers outside review, in
    ''' whole-project review, or when the question number is 4; every error, including the base
    ''' call's, is dropped unlogged.
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try

            MyBase.AfterClose()
            Dim mainForm As fomExam = My.Forms.fomExam

            If _IsReview = False OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 4 Then

                'データソースファイル
                Dim historyFileName As String = "record5-1-4.txt"
                Dim historyFilePath As String = IO.Path.Combine(strHistoryFolderPath, "5-04", historyFileName)
                Dim historyFilePath_files As String = IO.Path.Combine(strHistoryFolderPath, "5-04_files")

                Dim datasourceFileName As String = "顧客名簿.xlsx"
                Dim datasourceFilePath As String = IO.Path.Combine(path, datasourceFileName)
                ' This workbook sits directly under the backup root, apart from the 5-04_files
                ' copy, which goes with the folder delete below.
                Dim historyDatasourceFilePath As String = IO.Path.Combine(strHistoryFolderPath, datasourceFileName)

                If System.IO.File.Exists(datasourceFilePath) Then
                    clsCommon.DeleteFile(datasourceFilePath, 0)
                End If
                If System.IO.File.Exists(historyDatasourceFilePath) Then
                    clsCommon.DeleteFile(historyDatasourceFilePath, 0)
                End If

                If _IsReview Then
                    Select Case My.Forms.fomExam.ReviewMode
                    End Select
                End If

                If System.IO.File.Exists(historyFilePath) Then
                    clsCommon.DeleteFile(historyFilePath, 0)
                End If
                If System.IO.Directory.Exists(historyFilePath_files) Then
                    Try
                        System.IO.Directory.Delete(historyFilePath_files, True)
                    Catch ex As Exception
                    End Try
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Grades two points, a form-letter main document and the expected workbook as its data source,
    ''' and returns result.IsRight over the added checks.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean

        Dim result As New clsResult
        logger.Info("QE01")

        Try

            Dim currentdoc As Word.Document = Me._Word.App.ActiveDocument
            Dim mailmerge As Word.MailMerge = currentdoc.MailMerge
            Dim datasourceFile As String = "顧客名簿.xlsx"
            Dim datasourceFilePath As String = ""

            ' The expected workbook is the Result copy only when grading after the exam outside
            ' review; otherwise it is the study-folder file.
            If My.Forms.fomExam.ExamEnd AndAlso _IsReview = False Then
                datasourceFilePath = IO.Path.Combine(resultFolderPath, datasourceFile)
            Else
                datasourceFilePath = IO.Path.Combine(path, datasourceFile)
            End If

            ' Exit Function returns Boolean's default False without consulting result, and the
            ' closing QE02 log line is skipped.
            If System.IO.File.Exists(datasourceFilePath) = False Then
                result.AddResult(False)
                Exit Function
            End If

            '解答１：レター形式
            result.AddResult(currentdoc.MailMerge.MainDocumentType = Word.WdMailMergeMainDocType.wdFormLetters)

            result.AddResult(clsOfficeQuest.CompPathName(mailmerge.DataSource.Name, datasourceFilePath))

            currentdoc.UndoClear()

        Catch ex As Exception
            ' Any failure while reading the document counts as one failed check instead of
            ' propagating.
            logger.Warn("QE03")
            result.AddResult(False)
        End Try
        logger.Info("QE02")

        Return result.IsRight
    End Function
End Class
