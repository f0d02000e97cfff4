' Restores Word customisation files before a document opens: the live Normal template for task 7,
' a building-blocks template for task 8 and a theme-colour file for task 10. Each block takes its
' backup from the history backup folder while the exam is running, and from the desktop study
' folder once it has ended. Outside review, or in project review mode, every block runs; otherwise
' only the block matching the current quest runs. The other overrides forward to the base class,
' and AfterProject closes Office first.
Imports System.IO
Imports System.Threading
Imports log4net

Public Class Q5_Pj4Base
    Inherits clsWordQuest
    ''' <summary>
    ''' Named log4net logger; only BeforeOpen writes to it, and it logs the full exception text.
    ''' </summary>
    Private logger As ILog = LogManager.GetLogger("LQ5P4")

#Region "開く 前処理"
    ''' <summary>
    ''' 開く 前処理
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
        ' Any exception is logged and ends the method, so a failure in one task's block skips the
        ' restores for all tasks after it.
        Try
            ' The base preparation runs before any file below is restored; if it throws, no
            ' restore happens at all.
            MyBase.BeforeOpen(isRestore)
            '問題の操作前状態をコピーする
            Dim sourcePath As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim historyPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
            Dim destPath As String = clsMosBase.GetResourcesFolderPath(5)

            '2023 08追加
            Dim frmExam As fomExam
            ' Uses the form's default instance; its ExamEnd flag decides below whether backups
            ' come from history or from the desktop study folder.
            frmExam = fomExam
            ' Runs when not reviewing, when reviewing the whole project, or when reviewing only
            ' quest 7; the same three-way test guards the blocks for 8 and 10.
            If (Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse Me._ExamQuest.QuestNo = 7) Then
                '人: 問題5-7
                'Normal.dotm
                '      - PC上の"OFFICE操作前"　{デスクトップ}\MOS ExamFiles\backup\5-7\Normal.dotm
                '      - PC上の"OFFICE操作後"　{デスクトップ}\MOS ExamFiles\backup\5-7_Answer\Normal.dotm
                Dim TemplatesNormalFile As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice) '現在のノーマルテンプレート再セット
                Dim PreparationTemplatesNormal As String = ""  'バックアップ　ノーマルテンプレート準備
                Dim AnswerTemplatesNormal As String = ""        'バックアップ　ノーマルテンプレート再セット
                ' While the exam is running, the pair comes from history\backup\5-07 and
                ' 5-07_Answer; after it ends, it comes from the same-named folders in the desktop
                ' study folder.
                If Not frmExam.ExamEnd Then
                    PreparationTemplatesNormal = IO.Path.Combine(historyPath, "5-07")
                    AnswerTemplatesNormal = IO.Path.Combine(historyPath, "5-07_Answer")
                Else
                    PreparationTemplatesNormal = IO.Path.Combine(sourcePath, "5-07") 'デスクトップ下の「MOS ExamFiles」
                    AnswerTemplatesNormal = IO.Path.Combine(sourcePath, "5-07_Answer") 'デスクトップ下の「MOS ExamFiles」
                End If
                If Not IO.Directory.Exists(PreparationTemplatesNormal) Then IO.Directory.CreateDirectory(PreparationTemplatesNormal)
                ' Trace: with both backups present, the preparation copy is written to the live
                ' template and then overwritten by the answer copy below, so the live file ends as
                ' the answer copy. With no answer folder yet, the live template is saved as the
                ' preparation backup instead.
                If IO.File.Exists(IO.Path.Combine(PreparationTemplatesNormal, "Normal.dotm")) AndAlso IO.File.Exists(IO.Path.Combine(AnswerTemplatesNormal, "Normal.dotm")) Then
                    'Normal.dotm　準備
                    Call clsCommon.CopyFile(IO.Path.Combine(PreparationTemplatesNormal, "Normal.dotm"), TemplatesNormalFile)
                ElseIf Not IO.Directory.Exists(AnswerTemplatesNormal) AndAlso IO.File.Exists(TemplatesNormalFile) Then
                    Call clsCommon.CopyFile(TemplatesNormalFile, IO.Path.Combine(PreparationTemplatesNormal, "Normal.dotm"))
                End If
                ' Once this folder exists, the ElseIf above no longer refreshes the preparation
                ' backup from the live template on later calls.
                If Not IO.Directory.Exists(AnswerTemplatesNormal) Then
                    IO.Directory.CreateDirectory(AnswerTemplatesNormal)
                End If
                'Normal.dotm　操作後
                If IO.File.Exists(IO.Path.Combine(AnswerTemplatesNormal, "Normal.dotm")) Then
                    Call clsCommon.CopyFile(IO.Path.Combine(AnswerTemplatesNormal, "Normal.dotm"), TemplatesNormalFile)
                End If
            End If

            If (Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse Me._ExamQuest.QuestNo = 8) Then
                '人: 問題5-8
                'Building Blocks Volunteer.dotx
                '      - PC上の"OFFICE操作前"　{デスクトップ}\MOS ExamFiles\Volunteer.docx
                '      - PC上の"OFFICE操作後"　無し
                '無いのでスタイルの定義を再設定する（5_08_019.htm）
                Const CorrectFileName As String = "Building Blocks Volunteer.dotx"
                Dim TemplatesBuildingBlocksFile As String = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), CorrectFileName) '現在のBuildingBlocksテンプレート再セット
                Dim AnswerTemplatesBuildingBlocks As String = IO.Path.Combine(destPath, CorrectFileName)
                Dim PreparationTemplatesBuildingBlocks As String = ""
                If Not frmExam.ExamEnd Then
                    PreparationTemplatesBuildingBlocks = IO.Path.Combine(historyPath, CorrectFileName)
                Else
                    PreparationTemplatesBuildingBlocks = IO.Path.Combine(sourcePath, CorrectFileName) 'デスクトップ下の「MOS ExamFiles」
                End If
                ' A preparation backup always replaces the live file. The resources copy is used
                ' only when there is neither a backup nor a live file, so an existing live file is
                ' otherwise kept. Each copy is followed by a two-second pause.
                If IO.File.Exists(PreparationTemplatesBuildingBlocks) Then
                    Call clsCommon.CopyFile(PreparationTemplatesBuildingBlocks, TemplatesBuildingBlocksFile)
                    Thread.Sleep(2000)
                ElseIf Not IO.File.Exists(TemplatesBuildingBlocksFile) Then
                    '無い場合
                    Call clsCommon.CopyFile(AnswerTemplatesBuildingBlocks, TemplatesBuildingBlocksFile)
                    Thread.Sleep(2000)
                End If
            End If
            If (Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse Me._ExamQuest.QuestNo = 10) Then
                '人:問題5-10
                '残ってる問題
                '登録フォーム配色.xml
                '      - PC上の"OFFICE操作前"　{デスクトップ}\MOS ExamFiles\登録フォーム配色.xml
                '      - PC上の"OFFICE操作後"　{デスクトップ}\MOS ExamFiles\GreenEtched.xml
                '      - 元フォルダ %AppData%\Microsoft\Templates\Document Themes\Theme Colors
                Const CorrectFileName As String = "登録フォーム配色.xml"
                ' The target is the Theme Colors subfolder of the live Document Themes folder.
                Dim TemplatesDocumentThemesColorFile As String = IO.Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Colors", CorrectFileName)
                Dim PreparationTemplatesDocumentThemesColor As String = ""
                If Not frmExam.ExamEnd Then
                    PreparationTemplatesDocumentThemesColor = IO.Path.Combine(historyPath, CorrectFileName)
                Else
                    PreparationTemplatesDocumentThemesColor = IO.Path.Combine(sourcePath, CorrectFileName) 'デスクトップ下の「MOS ExamFiles」
                End If
                ' Only a preparation backup is copied; with none, the live theme-colour file is
                ' left as it is and nothing is created.
                If IO.File.Exists(PreparationTemplatesDocumentThemesColor) Then
                    Call clsCommon.CopyFile(PreparationTemplatesDocumentThemesColor, TemplatesDocumentThemesColorFile)
                End If
            End If
        Catch ex As Exception
            ' Logged and not rethrown, so BeforeOpen never reports a failure to its caller.
            logger.Error(ex.ToString)
        End Try
    End Sub
#End Region

#Region "問題作成前処理"
    ''' <summary>
    ''' 問題作成前処理
    ''' </summary>
    ''' <param name="isTask"></param>
    ''' <remarks></remarks>
    Public Overrides Sub BeforeProject(ByVal isTask As Boolean)
        Try
            ' Exceptions from the base are swallowed without logging; the other simple overrides
            ' below follow the same pattern.
            MyBase.BeforeProject(isTask)

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "閉じる前処理"
    ''' <summary>
    ''' 閉じる前処理 ここから
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "問題作成後処理"
    ''' <summary>
    ''' 問題作成後処理
    ''' </summary>
    Public Overrides Sub AfterProject(ByVal isTask As Boolean)
        ' Office is closed outside the Try, so an exception here propagates and skips the base
        ' AfterProject. Exceptions from the base itself are swallowed.
        Call _App.CloseOffice(False)
        Try
            MyBase.AfterProject(isTask)

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "閉じる後処理"
    ''' <summary>
    ''' 閉じる後処理
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()

        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
