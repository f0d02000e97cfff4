' Base for project 2 questions that restores files before the exam opens and wraps the other
' clsWordQuest lifecycle steps. BeforeOpen removes an es-ES editing language value and makes sure
' the history backup exists during the exam. For question 6 it restores 送付先リスト.xlsx and copies the
' saved 2-06_files contents back into the study folder. When the exam has ended outside review it
' also copies them into the Result folder. Exceptions in every override are swallowed, and
' AfterProject closes Office before the base call.
Imports WD = Microsoft.Office.Interop.Word

Public Class Q2_Pj2Base
    Inherits clsWordQuest

    Public Sub New()
        MyBase.New()
    End Sub
    'テスト開始前に実行する関数
    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        ' Any failure below ends BeforeOpen silently, leaving later copies undone.
        Try
            MyBase.BeforeOpen(isRestore)

            Dim strBaseHistoryFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
            Dim strBaseResultFolderPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
            Dim strResourceFolderPath As String = clsMosBase.GetResourcesFolderPath(2)
            Dim sfile As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
            Dim frmExam As fomExam = fomExam

            ' Runs before any condition, so the value is removed on every BeforeOpen that gets
            ' this far.
            clsCommon.DeleteRegValue(clsMos.OfficePreferEditLanguage, "es-ES")

            Dim strDestFolderPath = ""
            Dim strResultFolderPath = ""

            '履歴フォルダが存在しない場合は自動生成
            If frmExam.ExamEnd = False AndAlso IO.Directory.Exists(strHistoryFolderPath) = False Then
                ' Created only while the exam is running.
                IO.Directory.CreateDirectory(strHistoryFolderPath)
            End If
            '送付先リスト
            If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 6 Then
                ' Question 6 files are restored outside review, in project review mode, or when
                ' reviewing question 6.
                Dim SendFile As String = "送付先リスト.xlsx"
                Dim dfile As String = IO.Path.Combine(strBaseHistoryFolderPath, SendFile)
                Dim sfilepath As String = IO.Path.Combine(strResourceFolderPath, SendFile)
                Dim dfilepath As String = IO.Path.Combine(strBaseHistoryFolderPath, SendFile)
                Dim strHisfiledir As String = IO.Path.Combine(strHistoryFolderPath, SendFile)

                ' dfile and dfilepath name the same study-folder path, so an existing study copy
                ' is kept, and a missing one comes from the history backup when it exists,
                ' otherwise from the resources folder.
                If IO.File.Exists(strHisfiledir) Then
                    If IO.File.Exists(dfilepath) Then
                        If IO.File.Exists(dfile) = False Then
                            clsCommon.CopyFile(sfilepath, dfile)
                        End If
                    Else
                        If IO.File.Exists(dfile) = False Then
                            clsCommon.CopyFile(strHisfiledir, dfile)
                        End If
                    End If
                Else
                    If IO.File.Exists(dfilepath) Then
                        If IO.File.Exists(dfile) = False Then
                            clsCommon.CopyFile(strHisfiledir, dfile)
                        End If
                    Else
                        If IO.File.Exists(dfile) = False Then
                            clsCommon.CopyFile(sfilepath, dfile)
                        End If
                    End If

                End If


                ' Exam running: the source is the backup 2-06_files. Ended outside review: the
                ' study-folder 2-06_files plus Result\2-06_files. Ended in review: the study
                ' folder only, so strResultFolderPath stays empty.
                If frmExam.ExamEnd = False Then
                    strDestFolderPath = IO.Path.Combine(strHistoryFolderPath, "2-06_files")
                Else
                    If _IsReview = False Then
                        strDestFolderPath = IO.Path.Combine(strBaseHistoryFolderPath, "2-06_files")
                        strResultFolderPath = IO.Path.Combine(strBaseResultFolderPath, "2-06_files")
                    Else
                        strDestFolderPath = IO.Path.Combine(strBaseHistoryFolderPath, "2-06_files")
                    End If
                End If
                ' Each subfolder is restored as a same-named subfolder, overwriting; a failed folder
                ' copy is ignored.
                If IO.Directory.Exists(strDestFolderPath) Then
                    ' Top-level files of the source are copied by name straight into the study
                    ' folder.
                    For Each sfilepath In IO.Directory.GetFiles(strDestFolderPath)
                        clsCommon.CopyFile(sfilepath, IO.Path.Combine(strBaseHistoryFolderPath, IO.Path.GetFileName(sfilepath)))
                    Next
                    For Each sfolderpath In IO.Directory.GetDirectories(strDestFolderPath)
                        Try
                            My.Computer.FileSystem.CopyDirectory(sfolderpath, IO.Path.Combine(strBaseHistoryFolderPath, IO.Path.GetFileName(sfolderpath)), True)
                        Catch ex As Exception

                        End Try
                    Next
                End If
                ' An empty path fails Directory.Exists, so the Result copy is skipped whenever
                ' strResultFolderPath was not set above.
                If IO.Directory.Exists(strResultFolderPath) Then
                    For Each sfilepath In IO.Directory.GetFiles(strResultFolderPath)
                        clsCommon.CopyFile(sfilepath, IO.Path.Combine(strBaseResultFolderPath, IO.Path.GetFileName(sfilepath)))
                    Next
                    For Each sfolderpath In IO.Directory.GetDirectories(strResultFolderPath)
                        Try
                            My.Computer.FileSystem.CopyDirectory(sfolderpath, IO.Path.Combine(strBaseResultFolderPath, IO.Path.GetFileName(sfolderpath)), True)
                        Catch ex As Exception

                        End Try
                    Next
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub

    'タスク開始前に実行する関数
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)

        Catch ex As Exception

        End Try
    End Sub

    'プロジェクト終了前に実行する関数
    Public Overrides Sub BeforeClose()

        Try
            MyBase.BeforeClose()

        Catch ex As Exception

        End Try
    End Sub

    'タスク終了後実行
    Public Overrides Sub AfterProject(isTask As Boolean)
        ' Closing Office sits outside the Try, so an error here skips the base AfterProject.
        _App.CloseOffice(False)

        Try
            MyBase.AfterProject(isTask)

        Catch ex As Exception

        End Try
    End Sub


    '終了後実行
    Public Overrides Sub AfterClose()

        Try
            MyBase.AfterClose()

        Catch ex As Exception

        End Try
    End Sub
End Class
