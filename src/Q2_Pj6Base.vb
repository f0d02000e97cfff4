''' <summary>
''' Word exam handler for questions 2-15 and 2-17 that prepares Office state before the document
''' opens. For 2-15 it records the user's VBAWarnings registry value once in a Shift-JIS text file,
''' then applies a saved target value or a default of 2. For 2-17 it restores or records Normal.dotm
''' through a document/answer folder pair. Both steps use backup folders during the exam and the
''' desktop study folder after ExamEnd. In review mode each step runs only for its own question,
''' unless this is a Project review.
''' </summary>
Public Class Q2_Pj6Base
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
            ' バックアップのパス
            Dim backup_path As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            ' デフォルトのテンプレートファイル
            Dim normal_path As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)

            Dim objForm As fomExam = fomExam

            ' 復習モード中は「2-15」の場合のみ処理する
            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 15 Then

                '------------------------------------------------------------
                '　初期化：[問題15] デフォルトのマクロセキュリティ設定
                '------------------------------------------------------------
                Dim user_regi_file_name As String = "user_regiq2-6-1.txt" '　ユーザーの設定を保存するテキスト
                Dim regi_file_name As String = "regiq2-6-1.txt" '　指定するセキュリティ条件を保存するテキスト
                Dim document_dir As String = System.IO.Path.Combine(backup_path, "2-15")
                Dim doc_path As String = System.IO.Path.Combine(desktop_path, "2-15")
                Dim user_regi_file_path As String = ""
                Dim regi_file_path As String = ""
                Dim not_exists_backup As Boolean = False
                ' After ExamEnd, document_dir is pointed at the desktop folder, so the directory
                ' creation below targets the same folder as both text files.
                If objForm.ExamEnd = False Then
                    user_regi_file_path = System.IO.Path.Combine(document_dir, user_regi_file_name)
                    regi_file_path = System.IO.Path.Combine(document_dir, regi_file_name)
                Else
                    document_dir = doc_path
                    user_regi_file_path = System.IO.Path.Combine(doc_path, user_regi_file_name)
                    regi_file_path = System.IO.Path.Combine(doc_path, regi_file_name)
                End If
                ' The user's original value is saved only once. If user_regi_file already exists
                ' it is left untouched, and not_exists_backup becomes True exactly in that case. A
                ' missing VBAWarnings value writes no file. A non-numeric value makes CLng throw,
                ' and the outer Catch ends BeforeOpen, which also skips the 2-17 step.
                If System.IO.File.Exists(user_regi_file_path) = False Then
                    Dim now_regi_value As Object = clsCommon.GetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings")
                    If Not IsNothing(now_regi_value) Then
                        '　ディレクトリがない場合は、作成する
                        If System.IO.Directory.Exists(document_dir) = False Then
                            System.IO.Directory.CreateDirectory(document_dir)
                        End If

                        '　Shift-Jisで書き込む
                        Using sw = New System.IO.StreamWriter(user_regi_file_path, False, System.Text.Encoding.GetEncoding("shift_jis"))
                            sw.Write(CLng(now_regi_value))
                            sw.Close()
                        End Using
                    End If
                Else
                    not_exists_backup = True
                End If

                '　バックアップしたデータが設定されている場合は、その値をセットする
                If System.IO.File.Exists(regi_file_path) Then
                    Dim regi_value As String = ""
                    '　ディレクトリがない場合は、作成する
                    If System.IO.Directory.Exists(document_dir) = False Then
                        System.IO.Directory.CreateDirectory(document_dir)
                    End If

                    Using sr As New System.IO.StreamReader(regi_file_path, System.Text.Encoding.GetEncoding("shift_jis"))
                        regi_value = sr.ReadToEnd()
                        sr.Close()
                    End Using

                    If String.IsNullOrEmpty(regi_value) Then
                        clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", 2, Microsoft.Win32.RegistryValueKind.DWord)
                    Else
                        clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", regi_value, Microsoft.Win32.RegistryValueKind.DWord)
                    End If
                ElseIf not_exists_backup = False Then
                    clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", 2, Microsoft.Win32.RegistryValueKind.DWord)
                End If

            End If

            ' 復習モード中は「2-17」の場合のみ処理する
            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 17 Then

                '------------------------------------------------------------
                '　初期化：[問題17]　Document フォルダーにデフォルトのテンプレートファイルをコピー
                '------------------------------------------------------------
                Dim document_dir_17 As String = ""
                Dim answer_dir_17 As String = ""
                ' During the exam the pair is backup\2-17 and backup\2-17_Answer; after ExamEnd it
                ' is the desktop study folder's 2-17 and 2-17_Answer.
                If objForm.ExamEnd = False Then
                    document_dir_17 = System.IO.Path.Combine(backup_path, "2-17")
                    answer_dir_17 = System.IO.Path.Combine(backup_path, "2-17_Answer")
                Else
                    document_dir_17 = System.IO.Path.Combine(desktop_path, "2-17")
                    answer_dir_17 = System.IO.Path.Combine(desktop_path, "2-17_Answer")
                End If
                If System.IO.Directory.Exists(document_dir_17) = False Then
                    System.IO.Directory.CreateDirectory(document_dir_17)
                End If


                ' The document copy is restored when no answer copy is saved; otherwise the answer
                ' copy applied below decides the final template.
                If System.IO.File.Exists(System.IO.Path.Combine(document_dir_17, "Normal.dotm")) AndAlso Not System.IO.File.Exists(System.IO.Path.Combine(answer_dir_17, "Normal.dotm")) Then
                    clsCommon.CopyFile(System.IO.Path.Combine(document_dir_17, "Normal.dotm"), normal_path)
                Else
                    ' With no answer folder yet, the live template is recorded into
                    ' document_dir_17 so a later open can restore it. Once the answer folder
                    ' exists, the live template is not recorded again.
                    If System.IO.Directory.Exists(answer_dir_17) = False AndAlso System.IO.File.Exists(normal_path) Then
                        clsCommon.CopyFile(normal_path, System.IO.Path.Combine(document_dir_17, "Normal.dotm"))
                    End If
                End If


                ' テンプレートファイルのコピー(backup)
                If System.IO.Directory.Exists(answer_dir_17) = False Then
                    System.IO.Directory.CreateDirectory(answer_dir_17)
                End If
                ' This copy is applied last, so a saved answer copy overrides whatever the
                ' document step left at normal_path.
                If System.IO.File.Exists(System.IO.Path.Combine(answer_dir_17, "Normal.dotm")) Then
                    clsCommon.CopyFile(System.IO.Path.Combine(answer_dir_17, "Normal.dotm"), normal_path)
                End If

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
