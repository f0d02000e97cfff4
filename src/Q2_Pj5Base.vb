''' <summary>
''' Word exam handler for question 2-12. Before the document opens, it puts the Word default
''' template Normal.dotm into a known state and keeps saved copies of it. It uses a document/answer
''' folder pair, under the history backup folder while the exam runs or under the desktop study
''' folder after ExamEnd. It restores or records the template between that pair and the Office
''' templates path. The other overrides delegate to clsWordQuest and swallow exceptions.
''' </summary>
Public Class Q2_Pj5Base
    Inherits clsWordQuest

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
            ' 問題フォルダーのパス
            Dim doc_path As String = clsMosBase.GetResourcesFolderPath(2)
            ' バックアップのパス
            Dim backup_path As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

            ' 復習モード中の処理
            If (fomExam.ReviewMode <> fomExam.ReviewModes.Project) Then
                ' 復習モードで「2-12」以外の場合は、抜ける。
                If _IsReview AndAlso _ExamQuest.QuestNo <> 12 Then
                    Exit Sub
                End If
            End If

            Dim objForm As fomExam = fomExam

            '------------------------------------------------------------
            '　初期化：[問題12] デフォルトのテンプレートファイルを[Document]>[Templates]へコピー
            '------------------------------------------------------------
            Dim normal_path As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
            Dim document_dir As String = ""
            Dim answer_dir As String = ""
            ' During the exam the copies live in backup\2-12 and backup\2-12_Answer; after ExamEnd
            ' they come from the desktop study folder. Both folders are created if missing so the
            ' copies below have a target.
            If objForm.ExamEnd = False Then
                document_dir = System.IO.Path.Combine(backup_path, "2-12")
                answer_dir = System.IO.Path.Combine(backup_path, "2-12_Answer")
            Else
                document_dir = System.IO.Path.Combine(desktop_path, "2-12")
                answer_dir = System.IO.Path.Combine(desktop_path, "2-12_Answer")
            End If
            If System.IO.Directory.Exists(document_dir) = False Then
                System.IO.Directory.CreateDirectory(document_dir)
            End If
            If System.IO.Directory.Exists(answer_dir) = False Then
                System.IO.Directory.CreateDirectory(answer_dir)
            End If


            ' A saved document copy wins over the live template. With none saved, the live
            ' Normal.dotm is copied into the folder, so the first open records the user's own
            ' template.
            If System.IO.File.Exists(System.IO.Path.Combine(document_dir, "Normal.dotm")) Then
                clsCommon.CopyFile(System.IO.Path.Combine(document_dir, "Normal.dotm"), normal_path)
            ElseIf System.IO.File.Exists(normal_path) Then
                clsCommon.CopyFile(normal_path, System.IO.Path.Combine(document_dir, "Normal.dotm"))
            End If

            ' This copy is applied last, so when both saved copies exist the answer copy is the
            ' one left at normal_path.
            If System.IO.File.Exists(System.IO.Path.Combine(answer_dir, "Normal.dotm")) Then
                clsCommon.CopyFile(System.IO.Path.Combine(answer_dir, "Normal.dotm"), normal_path)
            End If

        Catch ex As Exception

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
