Imports System.IO
Imports log4net


Public Class Q1_11
    Inherits Q1_Pj3Base

    Private logger As ILog = LogManager.GetLogger("LQ111")
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Calls the base hook first, then places the template only in task mode, building the target
    ''' as desktop folder, study documents folder and study folder.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        MyBase.BeforeProject(isTask)
        If isTask Then
            '用紙チェック
            Dim letterTemplate = "学校レタースタイルテンプレート.dotx"
            ' AfterProject and AfterClose rebuild this same path and file name, so all three must
            ' stay identical or the cleanup will not find the copied template.
            Dim path As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim resoucesPath As String = clsMosBase.GetResourcesFolderPath(1)
            Dim letterFilePath = System.IO.Path.Combine(path, letterTemplate)
            Dim letterSampleTemplate = System.IO.Path.Combine(resoucesPath, letterTemplate)
            ' The letter template is copied from resources only when missing, so an existing copy
            ' is kept.
            If (Not File.Exists(letterFilePath)) Then
                ' 用紙のコピー
                Call clsCommon.CopyFile(letterSampleTemplate, letterFilePath)
            End If
        End If
    End Sub
    ''' <summary>
    ''' The template is removed after the task. AfterClose removes it again in case this step did
    ''' not run.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        ' The base hook runs before the deletion, so the template is still present during the
        ' base's own after-project work.
        MyBase.AfterProject(isTask)
        If isTask Then
            Dim path As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            ' The file name must match the one used in BeforeProject, or the copied template is
            ' left behind.
            Dim letterTemplate = "学校レタースタイルテンプレート.dotx"
            Dim letterFilePath = System.IO.Path.Combine(path, letterTemplate)

            ' テンプレートを消してしまう
            If File.Exists(letterFilePath) Then
                Call clsCommon.DeleteFile(letterFilePath, 0)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unlike the other hooks, this cleanup has no task-mode check, so it deletes the template on
    ''' every close if the file is present.
    ''' </summary>
    Public Overrides Sub AfterClose()
        Dim path As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

        ' Errors during close-time cleanup are ignored.
        Try
            Dim letterTemplate = "学校レタースタイルテンプレート.dotx"
            Dim letterFilePath = System.IO.Path.Combine(path, letterTemplate)

            ' テンプレートを消してしまう
            If File.Exists(letterFilePath) Then
                Call clsCommon.DeleteFile(letterFilePath, 0)
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
