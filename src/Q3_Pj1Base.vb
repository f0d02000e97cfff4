' Restores Word settings and files before a project or one of its quests opens, and closes Office
' after a project. BeforeOpen saves the current DontUpdateLinks registry value to a text file once
' and then forces it to 1. It also restores Normal.dotm from a baseline or answer snapshot, and
' restores 会社情報.docx into the work folder. Which steps run depends on _IsReview, the review mode
' and the quest number; where snapshots live depends on whether the exam has ended: the history
' backup folder while it runs, the work folder after. Each base-hook call is wrapped in a Try that
' ignores exceptions.
Imports System.IO
Imports Microsoft.Office.Interop

Public Class Q3_Pj1Base
    Inherits clsWordQuest
    '作業フォルダパス
    Private workFolderPath As String = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    '履歴フォルダパス
    Private HistoryFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
    'レソースフォルダパス
    Private resoucesPath As String = clsMosBase.GetResourcesFolderPath(3)
    ''' <summary>
    ''' Any exception aborts the remaining steps silently, so a failure in an early step skips every
    ''' later restore in this method.
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)


            Dim exam = fomExam
            ' アドイン起動直後
            Try
                ' 問題閉じてからプロジェクトを開く（もしくは再度採点する）までの間「表示中の文書（ヘッダー）」を表示
                MyBase.BeforeOpen(isRestore)
            Catch ex As Exception
            End Try
            ' Runs outside review or when reviewing the whole project. The registry value is
            ' written to the file only if the file does not exist yet, so the first value seen is
            ' kept: with DontUpdateLinks 0 the file gets 0 and the registry becomes 1, and later
            ' opens leave the 0 in the file.
            If (_IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project) Then
                'Wordオプション「リンク更新の確認をしない」を「はい（有効）」にする
                Dim strFilePath As String = "user_regiq3-1moto_DontUpdateLinks.txt"   'ファイルパス
                Dim filePath As String = ""
                Dim DontUpdateLinks As Integer = CType(clsCommon.GetRegValue(clsMos.OfficeOptionsKey, "DontUpdateLinks"), Integer)    'リンクの更新       0:プロンプト表示　1:更新しない　
                If exam.ExamEnd = False Then
                    If Not Directory.Exists(HistoryFolderPath) Then
                        Directory.CreateDirectory(HistoryFolderPath)
                    End If

                    filePath = Path.Combine(HistoryFolderPath, strFilePath)
                Else
                    filePath = Path.Combine(workFolderPath, strFilePath)
                End If
                If Not File.Exists(filePath) Then
                    ' Shift_JIS encoding; the integer is written as its decimal text.
                    Dim fs As New StreamWriter(filePath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                    fs.Write(DontUpdateLinks)
                    fs.Close()
                End If
                clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "DontUpdateLinks", 1, Microsoft.Win32.RegistryValueKind.DWord)
            End If


            '標準のテンプレートファイル（Normal.dotm）を解析用文書フォルダに復元 
            If (_IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 2) Then
                ' The 3-02 folder holds the baseline template and 3-02_Answer an answer template.
                ' An existing baseline is copied over the live Normal.dotm, otherwise the live
                ' file becomes the baseline. Then an answer copy, if present, overwrites the live
                ' file again, so it wins over the baseline.
                Dim stdTemplateFilePath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
                Dim backupStdTemplateFilePath As String = ""
                Dim backupStdTemplateFilePathans As String = ""
                If exam.ExamEnd = False Then
                    backupStdTemplateFilePath = Path.Combine(HistoryFolderPath, "3-02")
                    backupStdTemplateFilePathans = Path.Combine(HistoryFolderPath, "3-02_Answer")
                Else
                    backupStdTemplateFilePath = Path.Combine(workFolderPath, "3-02")
                    backupStdTemplateFilePathans = Path.Combine(workFolderPath, "3-02_Answer")
                End If
                ' Both folders are created up front so the baseline copy into 3-02 has a
                ' destination.
                If Not Directory.Exists(backupStdTemplateFilePath) Then Directory.CreateDirectory(backupStdTemplateFilePath)
                If Not Directory.Exists(backupStdTemplateFilePathans) Then Directory.CreateDirectory(backupStdTemplateFilePathans)

                If File.Exists(Path.Combine(backupStdTemplateFilePath, "Normal.dotm")) Then
                    clsCommon.CopyFile(Path.Combine(backupStdTemplateFilePath, "Normal.dotm"), stdTemplateFilePath)
                Else
                    If File.Exists(stdTemplateFilePath) Then
                        clsCommon.CopyFile(stdTemplateFilePath, Path.Combine(backupStdTemplateFilePath, "Normal.dotm"))
                    End If
                End If
                If File.Exists(Path.Combine(backupStdTemplateFilePathans, "Normal.dotm")) Then
                    clsCommon.CopyFile(Path.Combine(backupStdTemplateFilePathans, "Normal.dotm"), stdTemplateFilePath)
                End If
            End If

            ' Same save-and-force step as above, but only when reviewing quest 4 on its own, with
            ' its own file name so its saved value is kept apart from the project-level one.
            If (_IsReview AndAlso fomExam.ReviewMode <> fomExam.ReviewModes.Project AndAlso _ExamQuest.QuestNo = 4) Then '3-1-4故意で戻す時
                'Wordオプション「リンク更新の確認をしない」を「はい（有効）」にする
                Dim strFilePath As String = "user_regiq3-1-4moto_DontUpdateLinks.txt"  'ファイルパス
                Dim filePath As String = ""
                Dim DontUpdateLinks As Integer = CType(clsCommon.GetRegValue(clsMos.OfficeOptionsKey, "DontUpdateLinks"), Integer)    'リンクの更新       0:プロンプト表示　1:更新しない　
                If exam.ExamEnd = False Then
                    If Not Directory.Exists(HistoryFolderPath) Then
                        Directory.CreateDirectory(HistoryFolderPath)
                    End If

                    filePath = Path.Combine(HistoryFolderPath, strFilePath)
                Else
                    filePath = Path.Combine(workFolderPath, strFilePath)
                End If
                If Not File.Exists(filePath) Then
                    Dim fs As New StreamWriter(filePath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                    fs.Write(DontUpdateLinks)
                    fs.Close()
                End If
                clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "DontUpdateLinks", 1, Microsoft.Win32.RegistryValueKind.DWord)
            End If


            '「会社情報.docx」ファイルを解析用文書フォルダに復元
            If (_IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 5) Then
                Dim path1 As String = Path.Combine(workFolderPath, "会社情報.docx")
                Dim path2 As String = Path.Combine(resoucesPath, "会社情報.docx")
                Dim path3 As String = Path.Combine(HistoryFolderPath, "会社情報.docx")
                Dim path4 As String = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result\会社情報.docx")
                ' Source order: the history backup copy first; otherwise the resource original
                ' while the exam runs, or the Result folder copy after it ends. Whichever is
                ' chosen is copied to the work folder.
                If (File.Exists(path3)) Then
                    clsCommon.CopyFile(path3, path1)
                ElseIf fomExam.ExamEnd = False Then
                    clsCommon.CopyFile(path2, path1)
                Else
                    clsCommon.CopyFile(path4, path1)
                End If
            End If
            ' Quest 5 review variant of the registry step, run after the document restore above,
            ' with its own file name.
            If (_IsReview AndAlso fomExam.ReviewMode <> fomExam.ReviewModes.Project AndAlso _ExamQuest.QuestNo = 5) Then '3-1-5故意で戻す時
                'Wordオプション「リンク更新の確認をしない」を「はい（有効）」にする
                Dim strFilePath As String = "user_regiq3-1-5moto_DontUpdateLinks.txt"   'ファイルパス
                Dim filePath As String = ""
                Dim DontUpdateLinks As Integer = CType(clsCommon.GetRegValue(clsMos.OfficeOptionsKey, "DontUpdateLinks"), Integer)    'リンクの更新       0:プロンプト表示　1:更新しない　
                If exam.ExamEnd = False Then
                    If Not Directory.Exists(HistoryFolderPath) Then
                        Directory.CreateDirectory(HistoryFolderPath)
                    End If

                    filePath = Path.Combine(HistoryFolderPath, strFilePath)
                Else
                    filePath = Path.Combine(workFolderPath, strFilePath)
                End If
                If Not File.Exists(filePath) Then
                    Dim fs As New StreamWriter(filePath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                    fs.Write(DontUpdateLinks)
                    fs.Close()
                End If
                clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "DontUpdateLinks", 1, Microsoft.Win32.RegistryValueKind.DWord)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' BeforeProject, BeforeClose and AfterClose only forward to the base class, ignoring its
    ''' exceptions.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)
        Catch ex As Exception
        End Try
    End Sub
    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Office is closed before the base hook and outside the Try, so an error from closing is not
    ''' swallowed here.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        _App.CloseOffice(False)
        Try
            MyBase.AfterProject(isTask)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()
        Catch ex As Exception
        End Try
    End Sub


End Class
