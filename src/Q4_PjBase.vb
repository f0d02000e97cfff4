' Quest classes for Word project groups 4-3 to 4-8 derive from clsWordQuest and override its
' lifecycle hooks BeforeOpen, BeforeProject, BeforeClose, AfterProject and AfterClose. Each
' override calls the matching base method inside a Try whose Catch shows the error only in DEBUG
' builds, so release builds carry on without notice. The added work is in BeforeOpen. There, each
' class restores files and settings that its quests change: Normal.dotm, a registry option, a
' workbook, a folder tree, two style templates and a building-blocks template. While the exam
' runs, the saved state is read from the history backup folder, and after the exam ends it is read
' from the learner's study folder. AfterProject closes Office before it hands over to the base.
Imports MOS365.clsMosBase.enumProduct
Imports MOS365.clsClassBase

''' <summary>
'''  クエストクラス Word4-3～8(4-1,4-2は未対応)
''' </summary>
''' <remarks>初期メソッドのオーバーライド、共通メソッドの作成</remarks>
Public Class Q4_Pj3Base
    Inherits clsWordQuest

    Public Sub New()

    End Sub

    ''' <summary>
    ''' 試験開始前処理(MyBase.BeforeOpen()処理の前に記述) Prj用
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        ' Quests 4-10, 4-12 and 4-3 are prepared in that order inside one Try. An exception in an
        ' earlier step, such as a failed copy of Normal.dotm, therefore skips every later step,
        ' including the registry change for 4-3.
        Try
            ' The base preparation runs before any restore here, and if it throws, none of the
            ' restores below happen.
            MyBase.BeforeOpen(isRestore)
            '学習者ドキュメントフォルダ
            Dim studyPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _
                                                                    clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            '学習者リソース
            Dim dirResorces As String = clsMosBase.GetResourcesFolderPath(4)
            '履歴フォルダ
            Dim strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")


            ' The 4-10 and 4-3 blocks run outside review and in project review mode; in other
            ' reviews they run only for quest numbers 10 and 13. The 4-12 block runs only in a
            ' review of quest 12.
            With MOS365.fomExam
                '*********************** 業務有効性検証　添付 *********************
                'Word
                'クエスト 4-10
                'Normal.dotmを復元　　テンプレート(\documents\CustomOffieceTemplates)の
                If Not _IsReview OrElse MOS365.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 10 Then
                    ' Every copy in this block either reads or overwrites the file at sNmlPath,
                    ' which clsMos chooses according to the Office install type.
                    Dim sNmlPath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
                    Dim dirMai As String = ""
                    Dim dirAns As String = ""

                    ' During the exam the saved copies sit under the history backup; after it they
                    ' come from the study folder, so the same steps restore either the in-progress
                    ' state or the final state.
                    If .ExamEnd = False Then
                        dirMai = System.IO.Path.Combine(strHistoryFolderPath, "4-10")
                        dirAns = System.IO.Path.Combine(strHistoryFolderPath, "4-10_Answer")
                    Else
                        dirMai = System.IO.Path.Combine(studyPath, "4-10")
                        dirAns = System.IO.Path.Combine(studyPath, "4-10_Answer")
                    End If
                    ' Both folders are created first, so the backup copy below always has a target
                    ' folder.
                    If Not System.IO.Directory.Exists(dirMai) Then
                        System.IO.Directory.CreateDirectory(dirMai)
                    End If
                    If Not System.IO.Directory.Exists(dirAns) Then
                        System.IO.Directory.CreateDirectory(dirAns)
                    End If

                    ' A saved copy, when present, replaces the live template. If none exists yet,
                    ' the live template is backed up into the folder instead. Example: on the
                    ' first open the 4-10 folder is empty, so the live file is copied into it; on
                    ' the next open that copy overwrites the live file.
                    If System.IO.File.Exists(System.IO.Path.Combine(dirMai, "Normal.dotm")) Then
                        '何かに書き込まれていれば
                        System.IO.File.Copy(System.IO.Path.Combine(dirMai, "Normal.dotm"), sNmlPath, True)
                    Else
                        '履歴からコピー
                        If System.IO.File.Exists(sNmlPath) Then
                            System.IO.File.Copy(sNmlPath, System.IO.Path.Combine(dirMai, "Normal.dotm"), True)
                        End If
                    End If
                    ' An answer copy, when one exists, is applied last, so it overrides whatever
                    ' the previous step left at sNmlPath.
                    If System.IO.File.Exists(System.IO.Path.Combine(dirAns, "Normal.dotm")) Then
                        System.IO.File.Copy(System.IO.Path.Combine(dirAns, "Normal.dotm"), sNmlPath, True)
                    End If

                End If

                'クエスト 4-12
                'Normal.dotmを復元　　テンプレート(\documents\CustomOffieceTemplates)の
                If _IsReview AndAlso _ExamQuest.QuestNo = 12 Then
                    ' These are the same restore steps as for 4-10, but they use the 4-12 folders
                    ' and run only in a review of quest 12.
                    Dim sNmlPath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
                    Dim dirMai As String = ""
                    Dim dirAns As String = ""

                    If .ExamEnd = False Then
                        dirMai = System.IO.Path.Combine(strHistoryFolderPath, "4-12")
                        dirAns = System.IO.Path.Combine(strHistoryFolderPath, "4-12_Answer")
                    Else
                        dirMai = System.IO.Path.Combine(studyPath, "4-12")
                        dirAns = System.IO.Path.Combine(studyPath, "4-12_Answer")
                    End If
                    If Not System.IO.Directory.Exists(dirMai) Then
                        System.IO.Directory.CreateDirectory(dirMai)
                    End If
                    If Not System.IO.Directory.Exists(dirAns) Then
                        System.IO.Directory.CreateDirectory(dirAns)
                    End If

                    If System.IO.File.Exists(System.IO.Path.Combine(dirMai, "Normal.dotm")) Then
                        '何かに書き込まれていれば
                        System.IO.File.Copy(System.IO.Path.Combine(dirMai, "Normal.dotm"), sNmlPath, True)
                    Else
                        '履歴からコピー
                        If System.IO.File.Exists(sNmlPath) Then
                            System.IO.File.Copy(sNmlPath, System.IO.Path.Combine(dirMai, "Normal.dotm"), True)
                        End If
                    End If
                    If System.IO.File.Exists(System.IO.Path.Combine(dirAns, "Normal.dotm")) Then
                        System.IO.File.Copy(System.IO.Path.Combine(dirAns, "Normal.dotm"), sNmlPath, True)
                    End If

                End If


                'クエスト 4-3
                'リンクの自動更新しない設定の保存
                If Not _IsReview OrElse MOS365.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 13 Then
                    '保存ファイル名
                    Dim fName As String = "user_regiq4-3-4moto_DontUpdateLinks.txt"
                    ' filePath records the option's value from before this code first changed it,
                    ' in the backup folder during the exam or in the study folder after it.
                    Dim filePath As String = ""

                    ' CInt converts whatever GetRegValue returns. A value it cannot convert
                    ' throws, and the Catch then ends the method before the registry is changed.
                    Dim iDontUpdateLinks As Integer = CInt(clsCommon.GetRegValue(clsMos.OfficeOptionsKey, "DontUpdateLinks"))

                    '履歴ファイルの有無を確認
                    If .ExamEnd = False Then
                        '試験中の場合
                        If System.IO.Directory.Exists(strHistoryFolderPath) = False Then
                            System.IO.Directory.CreateDirectory(strHistoryFolderPath)
                        End If
                        filePath = System.IO.Path.Combine(strHistoryFolderPath, fName)
                    Else
                        '試験終了の場合
                        filePath = System.IO.Path.Combine(studyPath, fName)
                    End If

                    ' The value is written only when no record exists, so the first value seen is
                    ' kept. Example: the option starts at 0, so the file holds "0"; on the next
                    ' open the registry reads 1, but the file still says "0".
                    If System.IO.File.Exists(filePath) = False Then
                        ' append is False, so a new file is created holding only the integer as
                        ' Shift_JIS text, with no line break.
                        Dim sw As New System.IO.StreamWriter(filePath, False, System.Text.Encoding.GetEncoding("shift_jis"))

                        sw.Write(iDontUpdateLinks)  'レジストリの値を保存
                        sw.Close()
                    End If

                    ' The option is set to 1 on every pass through this block, whether or not a
                    ' record was just written.
                    clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "DontUpdateLinks", 1, Microsoft.Win32.RegistryValueKind.DWord)
                End If

            End With
        Catch ex As Exception
#If DEBUG Then
            ' Only DEBUG builds show the error. In release builds it is dropped and BeforeOpen
            ' returns normally, even if some restores did not run.
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' プロジェクト実施前処理(MyBase.BeforePorject()処理の前に記述)
    ''' ここでは終了時と同じものを返す。
    ''' 
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        ' Only the base step runs here. Its errors are shown in DEBUG builds and dropped
        ' otherwise.
        Try
            '各小問中に追加する処理
            MyBase.Beforeproject(isTask)
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' 試験終了前処理(MyBase.BeforeClose()処理の前に記述)
    ''' 
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()

        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' プロジェクト実施後処理(MyBase.AfterClose()処理の後に記述)
    '''
    '''
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        '各小問終了後処理
        _App.CloseOffice(False)
        ' CloseOffice sits before the Try, so an exception from it is not caught here and the base
        ' AfterProject does not run.
        Try
            MyBase.AfterProject(isTask)
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' 試験終了後処理(MyBase.AfterClose()処理の後に記述)
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()

        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

End Class

''' <summary>
''' Before each open it prepares the 会員リスト.xlsx workbook and, for quest 4-14, restores the saved
''' folder tree. Its other hooks only forward to the base.
''' </summary>
Public Class Q4_Pj4Base
    Inherits clsWordQuest

    Public Sub New()

    End Sub


    ''' <summary>
    ''' 試験開始前処理(MyBase.BeforeOpen()処理の前に記述)
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        ' The workbook step runs on every open. The 4-14 restore follows it and depends on the
        ' review condition.
        Try
            MyBase.BeforeOpen(isRestore)
            'パス関係
            '学習者ドキュメントフォルダ
            Dim studyPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _
                                                                    clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            ' During the exam the backup folder is created if missing; no other target folder is
            ' created in this method.
            Dim strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            '学習者リソース
            Dim dirResorces As String = clsMosBase.GetResourcesFolderPath(4)

            With MOS365.fomExam
                '　試験で使用する Excelファイルをコピーする
                Dim dirMai As String = ""
                Dim dirResult As String = ""

                ' dirStudyResult is a Result folder next to the study folder, under the same
                ' desktop documents folder.
                Dim dirStudyResult As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                                                      clsMos._StudyDocumentsFolderName, "Result")

                If .ExamEnd = False Then
                    ''試験中の場合
                    If System.IO.Directory.Exists(strHistoryFolderPath) = False Then
                        System.IO.Directory.CreateDirectory(strHistoryFolderPath)
                    End If
                End If

                Dim fName As String = "会員リスト.xlsx"

                '導入で開く用
                Dim srcPath As String = System.IO.Path.Combine(studyPath, fName)

                ' srcPath and dstStudyPath name the same file in the study folder, and srcResouces
                ' is the original in the resources folder.
                Dim srcResouces As String = System.IO.Path.Combine(dirResorces, fName)
                Dim dstStudyPath As String = System.IO.Path.Combine(studyPath, fName)
                Dim dstHistoryPath As String = System.IO.Path.Combine(strHistoryFolderPath, fName)

                'どちらかにファイルがあればそれをresultにコピーする
                '履歴のresultも
                If System.IO.File.Exists(dstHistoryPath) Then
                    If System.IO.File.Exists(dstStudyPath) Then
                        If Not System.IO.File.Exists(srcPath) Then
                            Call clsCommon.CopyFile(srcResouces, srcPath)
                        End If
                    Else
                        If Not System.IO.File.Exists(srcPath) Then
                            Call clsCommon.CopyFile(dstHistoryPath, srcPath)
                        End If
                    End If
                Else
                    If System.IO.File.Exists(dstStudyPath) Then
                        If Not System.IO.File.Exists(srcPath) Then
                            Call clsCommon.CopyFile(dstHistoryPath, srcPath)
                        End If
                    Else
                        If Not System.IO.File.Exists(srcPath) Then
                            Call clsCommon.CopyFile(srcResouces, srcPath)
                        End If
                    End If
                End If

                '4-14
                If Not _IsReview OrElse MOS365.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 14 Then
                    '4-14で追加されたフォルダ
                    '拡張データから除外設定されているフォルダも戻す
                    If .ExamEnd = False Then
                        '履歴フォルダ
                        dirMai = System.IO.Path.Combine(strHistoryFolderPath, "4-14_files")

                    Else
                        '終了時
                        '再チェック判断なら
                        If _IsReview = False Then
                            '復元時
                            '学習者ドキュメントフォルダ
                            dirMai = System.IO.Path.Combine(studyPath, "4-14_files")
                            ' dirResult is assigned only after the exam has ended outside review,
                            ' so only that case restores into the Result folder.
                            dirResult = System.IO.Path.Combine(dirStudyResult, "4-14_files")
                        Else
                            '再チェック
                            '学習者ドキュメントフォルダ
                            dirMai = System.IO.Path.Combine(studyPath, "4-14_files")

                        End If
                    End If
                    ' The source is the history backup's 4-14_files during the exam and the study
                    ' folder's 4-14_files after it. The contents go into the study folder itself,
                    ' not into a 4-14_files subfolder, and each folder in it is recreated there.
                    If System.IO.Directory.Exists(dirMai) Then
                        '直下にある可能性のあるファイルコピー
                        For Each z In System.IO.Directory.GetFiles(dirMai)
                            ' The file copies are outside the per-folder Try, so a failing
                            ' CopyFile ends the whole method through the outer Catch and skips the
                            ' folder copies.
                            Call clsCommon.CopyFile(z, System.IO.Path.Combine(studyPath, System.IO.Path.GetFileName(z)))
                        Next
                        For Each y In System.IO.Directory.GetDirectories(dirMai)
                            Try
                                ' Each subfolder is recreated under the same name in the study
                                ' folder, overwriting. An error is swallowed per subfolder, and
                                ' the remaining subfolders still copy.
                                My.Computer.FileSystem.CopyDirectory(y, System.IO.Path.Combine(studyPath, System.IO.Path.GetFileName(y)), True)
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                    ' The same restore applies here, with dirStudyResult as the target.
                    If System.IO.Directory.Exists(dirResult) Then
                        '直下にある可能性のあるファイルコピー
                        For Each z In System.IO.Directory.GetFiles(dirResult)
                            ' Each file at the top level of the saved Result tree is copied into
                            ' dirStudyResult under its own name.
                            Call clsCommon.CopyFile(z, System.IO.Path.Combine(dirStudyResult, System.IO.Path.GetFileName(z)))
                        Next
                        For Each y In System.IO.Directory.GetDirectories(dirResult)
                            Try
                                ' The overwrite flag is True, so existing files under the same
                                ' names in dirStudyResult are replaced.
                                My.Computer.FileSystem.CopyDirectory(y, System.IO.Path.Combine(dirStudyResult, System.IO.Path.GetFileName(y)), True)
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                End If


            End With
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' プロジェクト実施前処理(MyBase.BeforePorject()処理の前に記述)
    ''' ここでは終了時と同じものを返す。
    ''' 
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            '各小問中に追加する処理
            MyBase.Beforeproject(isTask)
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' 試験終了前処理(MyBase.BeforeClose()処理の前に記述)
    ''' 
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()

        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' プロジェクト実施後処理(MyBase.AfterClose()処理の後に記述)
    '''
    '''
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        '各小問終了後処理
        _App.CloseOffice(False)
        Try
            MyBase.AfterProject(isTask)
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' 試験終了後処理(MyBase.AfterClose()処理の後に記述)
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()

        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

End Class

''' <summary>
''' Before each open it restores two .dotx templates, for quests 4-15 and 4-16, from the backup, the
''' study folder or the resources folder.
''' </summary>
Public Class Q4_Pj5Base
    Inherits clsWordQuest

    Public Sub New()

    End Sub

    ''' <summary>
    ''' These paths are worked out once, when the instance is created, so BeforeOpen uses the
    ''' desktop folder and Office install type as they were at that moment.
    ''' </summary>
    Private path As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    Private strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    Private resoucesPath As String = clsMosBase.GetResourcesFolderPath(4)
    Private resultPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
    ''' <summary>
    ''' quickStylePath is the folder into which the 4-16 template is restored; clsMos chooses it by
    ''' the Office install type.
    ''' </summary>
    Private quickStylePath As String = clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice)

    ''' <summary>
    ''' 試験開始前処理(MyBase.BeforeOpen()処理の前に記述)
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        Try
            ' The base open runs first, and if it throws, neither template is restored.
            MyBase.BeforeOpen(isRestore)

            With MOS365.fomExam
                '4-15
                'dotxファイルの復元
                If Not _IsReview OrElse MOS365.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 15 Then
                    Dim fName As String = "給食試食会スタイルテンプレート.dotx"
                    Dim srcPath As String = System.IO.Path.Combine(resoucesPath, fName)
                    Dim dstStudyPath As String = System.IO.Path.Combine(path, fName)   '学習者フォルダ(\documents\studyNew)のパス
                    Dim dstHistoryPath As String = System.IO.Path.Combine(strHistoryFolderPath, fName)  '履歴をコピーするパス
                    Dim dstResultPath As String = System.IO.Path.Combine(resultPath, fName)

                    ' Nothing happens after the exam ends. During the exam, every open replaces
                    ' the study copy: from the history backup if one exists, otherwise from
                    ' resources.
                    If Not .ExamEnd Then
                        '終了後ではない場合
                        '　学習者ドキュメントフォルダにファイルがあれば
                        If System.IO.File.Exists(dstHistoryPath) Then
                            Call clsCommon.CopyFile(dstHistoryPath, dstStudyPath)
                        Else
                            Call clsCommon.CopyFile(srcPath, dstStudyPath)
                        End If

                    End If
                End If

                'クイックスタイル用
                If Not _IsReview OrElse MOS365.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 16 Then
                    Dim fName As String = "給食試食会.dotx"
                    ' In this block srcPath is the destination: the template in the quick-style
                    ' folder is the file that gets overwritten.
                    Dim srcPath As String = System.IO.Path.Combine(quickStylePath, fName)
                    Dim dstStudyPath As String = System.IO.Path.Combine(path, fName)   '学習者フォルダ(\documents\studyNew)のパス
                    Dim dstHistoryPath As String = System.IO.Path.Combine(strHistoryFolderPath, fName)  '履歴をコピーするパス
                    Dim dstResultPath As String = System.IO.Path.Combine(resultPath, fName)

                    ' During the exam the history copy overwrites the quick-style template; after
                    ' the exam the study folder's copy does. If the chosen source is missing, the
                    ' quick-style file is left unchanged.
                    If Not .ExamEnd Then
                        '終了後ではない場合
                        '　学習者ドキュメントフォルダにファイルがあれば
                        If System.IO.File.Exists(dstHistoryPath) Then
                            Call clsCommon.CopyFile(dstHistoryPath, srcPath)
                        End If
                    Else
                        If System.IO.File.Exists(dstStudyPath) Then
                            Call clsCommon.CopyFile(dstStudyPath, srcPath)
                        End If

                    End If
                End If

            End With


        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' プロジェクト実施前処理(MyBase.BeforePorject()処理の前に記述)
    ''' ここでは終了時と同じものを返す。
    ''' 
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            ' Only the base step runs here.
            MyBase.Beforeproject(isTask)
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' プロジェクト実施後処理(MyBase.AfterClose()処理の後に記述)
    '''
    '''
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        _App.CloseOffice(False)
        ' CloseOffice runs outside the Try, so an exception from it escapes to the caller and
        ' skips the base AfterProject.
        Try
            MyBase.AfterProject(isTask)
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' 試験終了前処理(MyBase.BeforeClose()処理の前に記述)
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()

        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' 試験終了後処理(MyBase.AfterClose()処理の後に記述)
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()

        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If

        Finally

        End Try
    End Sub

End Class

''' <summary>
''' Every hook only forwards to the base; no files or settings are restored here.
''' </summary>
Public Class Q4_Pj6Base
    Inherits clsWordQuest

    Public Sub New()

    End Sub


    ''' <summary>
    ''' 試験開始前処理(MyBase.BeforeOpen()処理の前に記述)
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)

        Catch ex As Exception
#If DEBUG Then
            ' Errors from the base open are shown only in DEBUG builds.
            ex.ShowMessage()
#End If
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' プロジェクト実施前処理(MyBase.BeforePorject()処理の前に記述)
    ''' ここでは終了時と同じものを返す。
    ''' 
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            '各小問中に追加する処理
            MyBase.Beforeproject(isTask)
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' 試験終了前処理(MyBase.BeforeClose()処理の前に記述)
    ''' 
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()

        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' プロジェクト実施後処理(MyBase.AfterClose()処理の後に記述)
    '''
    '''
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        '各小問終了後処理
        _App.CloseOffice(False)
        ' CloseOffice runs outside the Try, so an exception from it escapes to the caller and
        ' skips the base AfterProject.
        Try
            MyBase.AfterProject(isTask)
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' 試験終了後処理(MyBase.AfterClose()処理の後に記述)
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()

        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

End Class

''' <summary>
''' Every hook only forwards to the base; no files or settings are restored here.
''' </summary>
Public Class Q4_Pj7Base
    Inherits clsWordQuest

    Public Sub New()

    End Sub


    ''' <summary>
    ''' 試験開始前処理(MyBase.BeforeOpen()処理の前に記述)
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)


        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' プロジェクト実施前処理(MyBase.BeforePorject()処理の前に記述)
    ''' ここでは終了時と同じものを返す。
    ''' 
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            '各小問中に追加する処理
            MyBase.Beforeproject(isTask)
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' 試験終了前処理(MyBase.BeforeClose()処理の前に記述)
    ''' 
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()

        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' プロジェクト実施後処理(MyBase.AfterClose()処理の後に記述)
    '''
    '''
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        '各小問終了後処理
        _App.CloseOffice(False)
        ' CloseOffice runs outside the Try, so an exception from it escapes to the caller and
        ' skips the base AfterProject.
        Try
            MyBase.AfterProject(isTask)
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' 試験終了後処理(MyBase.AfterClose()処理の後に記述)
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()


        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

End Class

''' <summary>
''' Before each open it restores the Building Blocks Patisserie.dotx template into the
''' building-blocks folder, for quest 22.
''' </summary>
Public Class Q4_Pj8Base
    Inherits clsWordQuest

    Public Sub New()

    End Sub


    ''' <summary>
    ''' 試験開始前処理(MyBase.BeforeOpen()処理の前に記述)
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)
            '学習者ドキュメントフォルダ
            Dim path As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            '問題ファイルのリソースパス
            Dim dirResorces As String = clsMosBase.GetResourcesFolderPath(4)

            With MOS365.fomExam
                ' The branch is taken outside review, in project review mode, or in a review of
                ' quest 22.
                If Not _IsReview OrElse MOS365.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 22 Then

                    Dim fName As String = "Building Blocks Patisserie.dotx"
                    Dim dstBaseFolder As String = clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice)
                    ' dirDst and dirMai are file paths, not folders: dirDst is the template's
                    ' place in the building-blocks folder, and dirMai is the original in
                    ' resources.
                    Dim dirDst As String = System.IO.Path.Combine(dstBaseFolder, fName)
                    Dim dirMai As String = System.IO.Path.Combine(dirResorces, fName)
                    Dim dirDstMai As String = ""

                    ' dirDstMai is the saved copy: in the history backup during the exam, in the
                    ' study folder after it.
                    If Not .ExamEnd Then
                        dirDstMai = System.IO.Path.Combine(strHistoryFolderPath, fName)

                    Else
                        dirDstMai = System.IO.Path.Combine(path, fName)

                    End If
                    ' A saved copy always replaces the building-blocks template. Without one, the
                    ' resource original is copied only when no template is there yet, so an
                    ' existing template is kept.
                    If System.IO.File.Exists(dirDstMai) Then
                        '末尾の場合はコピー
                        System.IO.File.Copy(dirDstMai, dirDst, True)
                        ' Each copy is followed by a two-second pause before BeforeOpen returns.
                        System.Threading.Thread.Sleep(2000)
                    Else
                        If Not System.IO.File.Exists(dirDst) Then
                            System.IO.File.Copy(dirMai, dirDst, True)
                            System.Threading.Thread.Sleep(2000)

                        End If
                    End If
                End If

            End With
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' プロジェクト実施前処理(MyBase.BeforePorject()処理の前に記述)
    ''' ここでは終了時と同じものを返す。
    ''' 
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            MyBase.Beforeproject(isTask)
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try

    End Sub
    ''' <summary>
    ''' 試験終了前処理(MyBase.BeforeClose()処理の前に記述)
    ''' 
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()

        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' プロジェクト実施後処理(MyBase.AfterClose()処理の後に記述)
    '''
    '''
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        _App.CloseOffice(False)
        ' CloseOffice runs outside the Try, so an exception from it escapes to the caller and
        ' skips the base AfterProject.
        Try
            MyBase.AfterProject(isTask)
        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' 試験終了後処理(MyBase.AfterClose()処理の後に記述)
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try
            ' Only the base step runs here; its errors are shown in DEBUG builds and dropped
            ' otherwise.
            MyBase.AfterClose()

        Catch ex As Exception
#If DEBUG Then
            ex.ShowMessage()
#End If
        Finally

        End Try

    End Sub

End Class
