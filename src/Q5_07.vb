' Saves, restores and removes Word's global Normal template, a building-blocks template and a
' theme-color file. After closing Office, AfterProject saves the live Normal.dotm into
' backup\5-07_Answer while the exam runs. It then copies the Normal.dotm kept in backup\5-07, or
' in the study folder's 5-07 folder after the exam, back over the live one, and after the exam
' removes the 5-07 folders in backup and Result. On a non-task call it also backs up the
' building-blocks and theme-color files or deletes their Result copies, then deletes the live
' ones. AfterClose undoes the same changes per question 7, 8 or 10.
Imports System.IO
Public Class Q5_07
    Inherits Q5_Pj4Base

    Dim logger As log4net.ILog = log4net.LogManager.GetLogger("LQ507")

    Public Overrides Sub AfterProject(isTask As Boolean)

        Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim historyFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim sourceFileNormal As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        Dim resultFolderPath As String = IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
        Dim resultFolderPath_5_07 As String = IO.Path.Combine(resultFolderPath, "5-07")
        Dim resultFolderPath_5_07_Answer As String = IO.Path.Combine(resultFolderPath, "5-07_Answer")
        Dim mainForm As fomExam = My.Forms.fomExam
        Dim historyFolderPath_5_07_As As String = IO.Path.Combine(historyFolderPath, "5-07")
        Dim historyFolderPath_5_07_answer_As As String = IO.Path.Combine(historyFolderPath, "5-07_Answer")
        Dim resourcesHistoryFileNormal As String = ""

        '閉じる
        Me._App.CloseOffice(False)

        'Normal copy
        If Not mainForm.ExamEnd AndAlso File.Exists(sourceFileNormal) Then
            ' The snapshot must precede the restore below; swapping them would save the restored
            ' template instead of the live one.
            clsCommon.CopyFile(sourceFileNormal, IO.Path.Combine(historyFolderPath_5_07_answer_As, "Normal.dotm"))
        End If

        ' Restore source is backup\5-07 during the exam and <study folder>\5-07\Normal.dotm
        ' afterwards; nothing is restored when that file is absent.
        If mainForm.ExamEnd = False Then
            resourcesHistoryFileNormal = IO.Path.Combine(historyFolderPath_5_07_As, "Normal.dotm")
        Else
            resourcesHistoryFileNormal = IO.Path.Combine(path, "5-07\Normal.dotm")
        End If
        If File.Exists(resourcesHistoryFileNormal) Then
            clsCommon.CopyFile(resourcesHistoryFileNormal, sourceFileNormal)
        End If

        ' These deletions come after the restore and leave the study folder's 5-07 copy in place;
        ' both backup folders and both Result folders are removed.
        If mainForm.ExamEnd Then

            If Directory.Exists(historyFolderPath_5_07_As) Then
                Directory.Delete(historyFolderPath_5_07_As, True)
            End If
            If Directory.Exists(historyFolderPath_5_07_answer_As) Then
                Directory.Delete(historyFolderPath_5_07_answer_As, True)
            End If

            If Directory.Exists(resultFolderPath_5_07) Then
                Directory.Delete(resultFolderPath_5_07, True)
            End If
            If Directory.Exists(resultFolderPath_5_07_Answer) Then
                Directory.Delete(resultFolderPath_5_07_Answer, True)
            End If

        End If

        ' On a non-task call both extra files follow one pattern: backed up during the exam, their
        ' Result copy deleted after it, and the live file deleted either way.
        If Not isTask Then
            Const buildingBlocksFileName As String = "Building Blocks Volunteer.dotx"
            Dim resouceFilePath As String = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), buildingBlocksFileName)
            Dim backupFilePath As String = IO.Path.Combine(historyFolderPath, buildingBlocksFileName)
            Dim resultFilePath As String = IO.Path.Combine(resultFolderPath, buildingBlocksFileName)

            '閉じる
            Me._App.CloseOffice(False)

            If mainForm.ExamEnd = False Then
                'First Copy
                If Not Directory.Exists(historyFolderPath) Then
                    Directory.CreateDirectory(historyFolderPath)
                End If
                If File.Exists(resouceFilePath) Then
                    clsCommon.CopyFile(resouceFilePath, backupFilePath)
                End If
            Else
                'last Delete
                If File.Exists(resultFilePath) Then
                    clsCommon.DeleteFile(resultFilePath, 0)
                End If
            End If

            ' The live building-blocks file is removed in both phases, after any backup above has
            ' been taken.
            If File.Exists(resouceFilePath) Then
                clsCommon.DeleteFile(resouceFilePath, 0)
            End If

            Const fileThemeName As String = "登録フォーム配色.xml"
            Dim resouceFilePathTheme As String = IO.Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Colors", fileThemeName)
            Dim backupFilePathTheme As String = IO.Path.Combine(historyFolderPath, fileThemeName)
            Dim resultFilePathTheme As String = IO.Path.Combine(resultFolderPath, fileThemeName)

            '閉じる
            Me._App.CloseOffice(False)

            If mainForm.ExamEnd = False Then
                'First Copy
                If Not Directory.Exists(historyFolderPath) Then
                    Directory.CreateDirectory(historyFolderPath)
                End If
                If File.Exists(resouceFilePathTheme) Then
                    clsCommon.CopyFile(resouceFilePathTheme, backupFilePathTheme)
                End If
            Else
                'last Delete
                If File.Exists(resultFilePathTheme) Then
                    clsCommon.DeleteFile(resultFilePathTheme, 0)
                End If
            End If

            If File.Exists(resouceFilePathTheme) Then
                clsCommon.DeleteFile(resouceFilePathTheme, 0)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Office is closed outside the handler, so an error there reaches the caller; the rest runs
    ''' only for questions 7 to 10, and its errors are dropped.
    ''' </summary>
    Public Overrides Sub AfterClose()

        '質問No7～10

        Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim historyFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

        Const buildingBlocksFileName As String = "Building Blocks Volunteer.dotx"
        Dim resouceFilePath As String = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), buildingBlocksFileName)

        '閉じる
        Me._App.CloseOffice(False)
        Try
            If _ExamQuest.QuestNo >= 7 AndAlso _ExamQuest.QuestNo <= 10 Then

                ' Each block runs outside review, in whole-project review, or when reviewing its
                ' own question (7 Normal, 8 building blocks, 10 theme colors), so reviewing
                ' question 9 alone runs none of them.
                If _IsReview = False OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 7 Then

                    Dim sourceFileNormal As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
                    Dim historyFolderPath_5_07_As As String = IO.Path.Combine(historyFolderPath, "5-07")
                    Dim historyFolderPath_5_07_answer_As As String = IO.Path.Combine(historyFolderPath, "5-07_Answer")
                    ' The answer snapshot is discarded and the Normal.dotm kept in backup\5-07 is
                    ' copied over the live template, while that backup itself is kept.
                    If File.Exists(IO.Path.Combine(historyFolderPath_5_07_answer_As, "Normal.dotm")) Then
                        clsCommon.DeleteFile(IO.Path.Combine(historyFolderPath_5_07_answer_As, "Normal.dotm"), 0)
                    End If

                    If File.Exists(IO.Path.Combine(historyFolderPath_5_07_As, "Normal.dotm")) Then
                        clsCommon.CopyFile(IO.Path.Combine(historyFolderPath_5_07_As, "Normal.dotm"), sourceFileNormal)
                    End If
                End If

                '質問No8　文書パーツ
                If _IsReview = False OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 8 Then
                    ' Both the live building-blocks file and its backup copy are deleted.
                    If File.Exists(resouceFilePath) Then
                        clsCommon.DeleteFile(resouceFilePath, 0)
                    End If
                    If File.Exists(IO.Path.Combine(historyFolderPath, buildingBlocksFileName)) Then
                        clsCommon.DeleteFile(IO.Path.Combine(historyFolderPath, buildingBlocksFileName), 0)
                    End If

                End If
                If _IsReview = False OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 10 Then

                    Const fileThemeName As String = "登録フォーム配色.xml"
                    Dim resouceFilePathTheme As String = IO.Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Colors", fileThemeName)
                    If File.Exists(resouceFilePathTheme) Then
                        clsCommon.DeleteFile(resouceFilePathTheme, 0)
                    End If
                    If File.Exists(IO.Path.Combine(historyFolderPath, fileThemeName)) Then
                        clsCommon.DeleteFile(IO.Path.Combine(historyFolderPath, fileThemeName), 0)
                    End If
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub

End Class
