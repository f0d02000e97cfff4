''' <summary>
''' Handles Normal.dotm for the 2-12 exercise after the project and after closing. AfterProject
''' closes Office and, only for task calls, first backs up the current template into
''' backup\2-12_Answer. It then replaces the template from backup\2-12, or from the study folder
''' when fomExam.ExamEnd is True, and deletes the 2-12 folders at exam end. AfterClose deletes the
''' saved answer template and restores Normal.dotm from backup\2-12. Both methods swallow
''' exceptions.
''' </summary>
Public Class Q2_12
    Inherits Q2_Pj5Base
    Private logger As log4net.ILog
    Sub New()
        logger = log4net.LogManager.GetLogger("LQ212")
    End Sub

    Public Overrides Sub AfterProject(isTask As Boolean)
        ' 終了時に確実に閉じる（戻りでもエラーになってしまうため（あと、メッセージ BOX は表示されない））
        _App.CloseOffice(False)
        Try
            MyBase.AfterProject(isTask)
            With fomExam
                Dim studyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
                ' Worddata作成フォルダーパス
                Dim parentPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
                ' Result
                Dim resultFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
                ' 終了時に確実に閉じる（戻りでもエラーになってしまうため（あと、メッセージ BOX は表示されない））
                _App.CloseOffice(False)

                ' Non-task calls stop here. Q2_11.AfterProject runs the same template steps for
                ' the opposite case.
                If Not isTask Then Return

                ' Normal.dotmファイルの移行
                Dim normalfp As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
                Dim forwardPath As String = IO.Path.Combine(resultFolderPath, "2-12")
                Dim nextPath As String = IO.Path.Combine(resultFolderPath, "2-12_Answer")
                Dim forwardBackupPath As String = IO.Path.Combine(parentPath, "2-12")
                Dim backupPath As String = IO.Path.Combine(parentPath, "2-12_Answer")
                Dim copyFilePath As String = ""

                ' The backup has to be taken before the copy below overwrites Normal.dotm. When
                ' ExamEnd is True, no backup is made.
                If .ExamEnd = False AndAlso IO.File.Exists(normalfp) Then
                    clsCommon.CopyFile(normalfp, IO.Path.Combine(backupPath, "Normal.dotm"))
                End If
                If .ExamEnd = False Then
                    copyFilePath = IO.Path.Combine(forwardBackupPath, "Normal.dotm")
                Else
                    copyFilePath = IO.Path.Combine(studyFolderPath, "2-12\Normal.dotm")
                End If
                ' If the chosen source file is missing, Normal.dotm is left as it is.
                If IO.File.Exists(copyFilePath) Then
                    clsCommon.CopyFile(copyFilePath, normalfp)
                End If

                ' At exam end the four 2-12 folders under backup and Result are removed
                ' recursively, so later runs find no saved templates.
                If .ExamEnd = True Then
                    If IO.Directory.Exists(forwardBackupPath) Then
                        IO.Directory.Delete(forwardBackupPath, True)
                    End If
                    If IO.Directory.Exists(backupPath) Then
                        IO.Directory.Delete(backupPath, True)
                    End If
                    If IO.Directory.Exists(forwardPath) Then
                        IO.Directory.Delete(forwardPath, True)
                    End If
                    If IO.Directory.Exists(nextPath) Then
                        IO.Directory.Delete(nextPath, True)
                    End If
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub
    Public Overrides Sub AfterClose()
        Dim studyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        ' Worddata作成フォルダーパス
        Dim parentPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")

        Try
            MyBase.AfterClose()

            ' This runs outside review mode, in project review mode, or when question 12 is
            ' reviewed. If backup\2-12 has no Normal.dotm, only the answer copy is deleted and the
            ' live template is not touched.
            If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 12 Then
                ' Normal.dotmファイルパス
                Dim tmpfp As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
                Dim forwardPath As String = IO.Path.Combine(parentPath, "2-12")
                Dim backupPath As String = IO.Path.Combine(parentPath, "2-12_Answer")
                If IO.File.Exists(IO.Path.Combine(backupPath, "Normal.dotm")) Then
                    clsCommon.DeleteFile(IO.Path.Combine(backupPath, "Normal.dotm"), 0)
                End If
                If IO.File.Exists(IO.Path.Combine(forwardPath, "Normal.dotm")) Then
                    clsCommon.CopyFile(IO.Path.Combine(forwardPath, "Normal.dotm"), tmpfp)
                End If

            End If

        Catch ex As Exception
        End Try
    End Sub
End Class
