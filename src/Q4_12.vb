' Manages the 4-12 step's Normal.dotm template. AfterProject runs only for task calls. It closes
' Office and saves the current Normal.dotm to backup\4-12_Answer while the exam is open. It then
' restores Normal.dotm from backup\4-12, or from the desktop study 4-12 folder once the exam has
' ended, and after the exam ends it clears the 4-12 backup and Result folders. AfterClose removes
' the answer copy and copies backup\4-12\Normal.dotm back over the live template.
Imports Microsoft.Office.Interop
Imports log4net

Public Class Q4_12
    Inherits Q4_Pj3Base

    Dim logger As ILog = LogManager.GetLogger("LQ412")

    ''' <summary>
    ''' Non-task calls return at once. There is no Try here, so a failing copy or delete, such as
    ''' File.Copy into a missing 4-12_Answer folder, propagates to the caller.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        If Not isTask Then
            Return
        End If
        'テンプレートノーマルのための処理
        Dim fom As fomExam = fomExam
        Dim dirDesktopStudy = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim dirHistoryBackup = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
        Dim dirResultStudy = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
        Dim resultDir = IO.Path.Combine(dirResultStudy, "4-12")
        Dim resultAnswerDir = IO.Path.Combine(dirResultStudy, "4-12_Answer")
        Dim backupDir = IO.Path.Combine(dirHistoryBackup, "4-12")
        Dim backupAnswerDir = IO.Path.Combine(dirHistoryBackup, "4-12_Answer")
        'Wordの閉じる
        _App.CloseOffice(False)
        'Normalファイル復旧
        Dim fileNormalOrg As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)

        'Normalファイルが正常に存在する模擬試験（中断ではない）は回答フォルダに待避する
        Dim fileNormal As String = ""
        ' The user's Normal.dotm is saved before the restore below overwrites it, and only while
        ' the exam has not ended.
        If IO.File.Exists(fileNormalOrg) AndAlso Not fom.ExamEnd Then
            System.IO.File.Copy(fileNormalOrg, System.IO.Path.Combine(backupAnswerDir, "Normal.dotm"), True)
        End If
        If Not fom.ExamEnd Then
            fileNormal = IO.Path.Combine(backupDir, "Normal.dotm")
        Else
            fileNormal = IO.Path.Combine(dirDesktopStudy, "4-12\Normal.dotm")
        End If
        If IO.File.Exists(fileNormal) Then
            System.IO.File.Copy(fileNormal, fileNormalOrg, True)
        End If
        ' After the exam ends the 4-12 folders are deleted, so a later AfterClose finds no backup
        ' and leaves Normal.dotm as restored here.
        If fom.ExamEnd Then
            If IO.Directory.Exists(backupDir) Then
                IO.Directory.Delete(backupDir, True)
            End If
            If IO.Directory.Exists(backupAnswerDir) Then
                IO.Directory.Delete(backupAnswerDir, True)
            End If
            If IO.Directory.Exists(resultDir) Then
                IO.Directory.Delete(resultDir, True)
            End If
            If IO.Directory.Exists(resultAnswerDir) Then
                IO.Directory.Delete(resultAnswerDir, True)
            End If
        End If
    End Sub

    Public Overrides Sub AfterClose()
        Dim dirDesktopStudy = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim dirResourcesStudy As String = clsMosBase.GetResourcesFolderPath(4)
        Dim dirHistoryBackup As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
        MyBase.AfterClose()
        Try
            ' The Normal.dotm cleanup runs outside review, in Project review mode, or when the
            ' question number is 12, and is skipped in every other review case.
            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 12 Then
                'Normalテンプレートは学習・模擬試験の実行前に強制的に置き換えているため、
                'ここでは本問に関する部分のみ置換。
                Dim fileNormalOrg As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
                Dim backupDir = IO.Path.Combine(dirHistoryBackup, "4-12")
                Dim backupAnswerDir = IO.Path.Combine(dirHistoryBackup, "4-12_Answer")
                If IO.File.Exists(IO.Path.Combine(backupAnswerDir, "Normal.dotm")) Then
                    IO.File.Delete(IO.Path.Combine(backupAnswerDir, "Normal.dotm"))
                End If
                If IO.File.Exists(IO.Path.Combine(backupDir, "Normal.dotm")) Then
                    System.IO.File.Copy(IO.Path.Combine(backupDir, "Normal.dotm"),
                                        fileNormalOrg, True)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
