''' <summary>
''' Word exam handler for question 2-21. Before the document opens, it makes sure the Excel workbook
''' 受講者名簿.xlsx is in the desktop study folder, taken from the backup folder if saved there and
''' otherwise from the resources master copy. It then copies the contents of a 2-21_files folder
''' over the desktop study folder: from the backup during the exam, or from the desktop after
''' ExamEnd. Outside review, it also copies Result\2-21_files into the Result folder. Failures in
''' BeforeOpen are logged; the other overrides swallow them.
''' </summary>
Public Class Q2_Pj8Base
    Inherits clsWordQuest
    ''' <summary>
    ''' This logger is used only by BeforeOpen's outer Catch; the other overrides discard their
    ''' exceptions.
    ''' </summary>
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ2Pj8")

    Public Sub New()

    End Sub

    ''' <summary>
    ''' オープン前イベント
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        Try

            MyBase.BeforeOpen(isRestore)

            ' デスクトップのパス
            Dim desktop_path As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            ' バックアップのパス
            Dim backup_path As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            Dim result_path As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
            ' 問題フォルダーのパス
            Dim doc_path As String = clsMosBase.GetResourcesFolderPath(2)

            Dim objForm As fomExam = fomExam

            Dim target As String = ""
            Dim target_result As String = ""

            ' During the exam the backup folder is created up front, before the review check, so
            ' it exists even when a review run exits early.
            If (objForm.ExamEnd = False) Then
                'バックアップディレクトリがないと無理
                If (System.IO.Directory.Exists(backup_path) = False) Then
                    System.IO.Directory.CreateDirectory(backup_path)
                End If
            End If


            '------------------------------------------------------------
            '　初期化：[問題21] デフォルトのExcelファイル「受講者名簿」を[デスクトップ]>[MOSExcel Lesson]フォルダーへコピー
            '------------------------------------------------------------
            ' 復習モード中の処理
            If (fomExam.ReviewMode <> fomExam.ReviewModes.Project) Then
                ' 復習モードで「2-21」以外の場合は、抜ける。
                If _IsReview AndAlso _ExamQuest.QuestNo <> 21 Then
                    Exit Sub
                End If
            End If

            Dim meibo_file_name As String = "受講者名簿.xlsx"
            Dim own_meibo_path As String = System.IO.Path.Combine(desktop_path, meibo_file_name)
            Dim master_meibo_path As String = System.IO.Path.Combine(doc_path, meibo_file_name)
            Dim now_meibo_path As String = System.IO.Path.Combine(desktop_path, meibo_file_name)
            Dim history_meibo_path As String = System.IO.Path.Combine(backup_path, meibo_file_name)

            ' own_meibo_path and now_meibo_path name the same desktop file, so a copy happens only
            ' when that file is missing: from the backup when one exists, otherwise from the
            ' resources master. File.Copy without overwrite is reached only after that missing
            ' check. A missing master makes it throw, and the outer Catch logs the error and skips
            ' the folder restores below.
            If System.IO.File.Exists(history_meibo_path) = True Then
                If System.IO.File.Exists(now_meibo_path) = True Then
                    If System.IO.File.Exists(own_meibo_path) = False Then
                        'マスタからデストップにコピー
                        System.IO.File.Copy(master_meibo_path, own_meibo_path)
                    End If

                Else
                    If System.IO.File.Exists(own_meibo_path) = False Then
                        'バックアップからデストップにコピー
                        System.IO.File.Copy(history_meibo_path, own_meibo_path)
                    End If
                End If

            Else
                If System.IO.File.Exists(now_meibo_path) = True Then
                    If System.IO.File.Exists(own_meibo_path) = False Then
                        'バックアップからデストップにコピー
                        System.IO.File.Copy(history_meibo_path, own_meibo_path)
                    End If
                Else
                    If System.IO.File.Exists(own_meibo_path) = False Then
                        'マスタからデストップにコピー
                        System.IO.File.Copy(master_meibo_path, own_meibo_path)
                    End If
                End If

            End If

            ' The source is the backup during the exam and the desktop after ExamEnd. Only
            ' non-review runs after the exam also set target_result for the Result folder restore.
            If (objForm.ExamEnd = False) Then
                target = System.IO.Path.Combine(backup_path, "2-21_files")
            Else
                If (_IsReview = False) Then
                    target = System.IO.Path.Combine(desktop_path, "2-21_files")
                    target_result = System.IO.Path.Combine(result_path, "2-21_files")
                Else
                    target = System.IO.Path.Combine(desktop_path, "2-21_files")
                End If
            End If


            ' Top-level files are copied with overwrite into the desktop study folder. Each
            ' subdirectory is copied recursively with overwrite, and a failure on one subdirectory
            ' is ignored so the others still copy.
            If (System.IO.Directory.Exists(target) = True) Then
                Dim aryFile As String() = System.IO.Directory.GetFiles(target)
                For Each filename As String In aryFile
                    '同じファイル存在する場合は、上書き
                    System.IO.File.Copy(filename, System.IO.Path.Combine(desktop_path, System.IO.Path.GetFileName(filename)), True)
                Next

                Dim aryDir As String() = System.IO.Directory.GetDirectories(target)
                For Each dirname As String In aryDir
                    Try
                        '再帰的にフォルダーコピー
                        My.Computer.FileSystem.CopyDirectory(dirname, System.IO.Path.Combine(desktop_path, System.IO.Path.GetFileName(dirname)), True)
                    Catch ex As Exception

                    End Try

                Next
            End If


            ' This repeats the same restore for the Result folder: the files and subdirectories of
            ' Result\2-21_files are copied into Result itself.
            If (System.IO.Directory.Exists(target_result) = True) Then
                Dim aryFile As String() = System.IO.Directory.GetFiles(target_result)
                For Each filename As String In aryFile
                    '同じファイル存在する場合は、上書き
                    System.IO.File.Copy(filename, System.IO.Path.Combine(result_path, System.IO.Path.GetFileName(filename)), True)
                Next

                Dim aryDir As String() = System.IO.Directory.GetDirectories(target_result)
                For Each dirname As String In aryDir
                    Try
                        '再帰的にフォルダーコピー
                        My.Computer.FileSystem.CopyDirectory(dirname, System.IO.Path.Combine(result_path, System.IO.Path.GetFileName(dirname)), True)
                    Catch ex As Exception

                    End Try

                Next
            End If


        Catch ex As Exception
            ' Any failure above is written to the log, and BeforeOpen still returns normally to
            ' its caller.
            logger.Error(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' 問題の実行前イベント
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        ' Exceptions from the base handler are swallowed, so a failure here never reaches the
        ' caller.
        Try

            MyBase.BeforeProject(isTask)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' クローズ前イベント
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try

            MyBase.BeforeClose()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' 問題の実行後イベント
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)

        ' OFFICEを終了
        _App.CloseOffice(False)

        ' CloseOffice above runs outside this Try, so an exception from it reaches the caller and
        ' the base AfterProject does not run.
        Try

            MyBase.AfterProject(isTask)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' クローズ後イベント
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try

            MyBase.AfterClose()

        Catch ex As Exception

        End Try
    End Sub

End Class
