' Restores Word's templates after a task that creates a quick style template and changes
' Normal.dotm. AfterProject closes Office and, during the exam, keeps the user's Normal.dotm as an
' answer copy. It then puts back the saved Normal.dotm from history, or from the study folder
' after the exam. It also moves the new template out of the quick styles folder, and after the
' exam it clears the 1-14 history and result folders. AfterClose closes Office, deletes the
' template copies and the answer copy, and restores Normal.dotm from history.
Imports MOS365.MOSGlobal
Imports System.Windows.Forms
Imports System.IO

Imports File = System.IO.File

Public Class Q1_14
    Inherits Q1_Pj4Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ114")
    Public Overrides Sub AfterProject(isTask As Boolean)
        Dim fom = fomExam
        Dim strNewStyleName As String = "会報スタイル.dotx"
        Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
        Dim strHistoryFolderPath As String = IO.Path.Combine(GetHistoyFolderPath(), "backup") '履歴用フォルダ名
        Dim resultFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, "Result")

        ' The quick styles location depends on whether Office is a store install, as does the
        ' Normal.dotm path below.
        Dim quickStyleFilePath = IO.Path.Combine(GetQuickStylesPath(clsCommon.IsStoreOffice), strNewStyleName)

        ' Office is closed before any template file is copied or replaced.
        _App.CloseOffice(False)
        Dim templatesNormalFilePath = GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        Dim resultNormalFolderPath = IO.Path.Combine(resultFolderPath, "1-14")
        Dim resultNormalFilePath = IO.Path.Combine(resultFolderPath, "1-14_Answer")
        Dim historyNormalFilePath = IO.Path.Combine(strHistoryFolderPath, "1-14")
        Dim historyNormalAnswerPath = IO.Path.Combine(strHistoryFolderPath, "1-14_Answer")
        Dim projectResultFilePath = IO.Path.Combine(resultFolderPath, strNewStyleName)

        Dim historyErrorTemplateFilePath As String = ""
        Dim historyErrorNormalFilePath As String = ""

        ' The user's edited Normal.dotm is kept in "1-14_Answer" only during the exam; after it,
        ' that folder is deleted below.
        If IO.File.Exists(templatesNormalFilePath) AndAlso Not fom.ExamEnd Then
            clsCommon.CopyFile(templatesNormalFilePath, IO.Path.Combine(historyNormalAnswerPath, "Normal.dotm"))
        End If

        ' Chooses where the restored Normal.dotm comes from and where the template is moved:
        ' history during the exam, the study folder after it.
        If Not fom.ExamEnd Then
            historyErrorNormalFilePath = IO.Path.Combine(historyNormalFilePath, "Normal.dotm")
            historyErrorTemplateFilePath = IO.Path.Combine(strHistoryFolderPath, strNewStyleName)
        Else
            historyErrorNormalFilePath = IO.Path.Combine(path, "1-14\Normal.dotm")
            historyErrorTemplateFilePath = IO.Path.Combine(path, strNewStyleName)
        End If

        ' The live Normal.dotm is overwritten only if a saved copy exists; otherwise the user's
        ' changes stay in effect.
        If IO.File.Exists(historyErrorNormalFilePath) Then
            clsCommon.CopyFile(historyErrorNormalFilePath, templatesNormalFilePath)
        End If
        ' Copy then delete moves the template, so Word's quick styles folder no longer holds it.
        If IO.File.Exists(quickStyleFilePath) Then
            clsCommon.CopyFile(quickStyleFilePath, historyErrorTemplateFilePath)
            clsCommon.DeleteFile(quickStyleFilePath, 0)
        End If

        ' After the exam, the 1-14 history and result folders and the result copy of the template
        ' are all removed.
        If fom.ExamEnd Then
            If IO.Directory.Exists(historyNormalFilePath) Then
                IO.Directory.Delete(historyNormalFilePath, True)
            End If
            If IO.Directory.Exists(historyNormalAnswerPath) Then
                IO.Directory.Delete(historyNormalAnswerPath, True)
            End If
            If IO.Directory.Exists(resultNormalFolderPath) Then
                IO.Directory.Delete(resultNormalFolderPath, True)
            End If
            If IO.Directory.Exists(resultNormalFilePath) Then
                IO.Directory.Delete(resultNormalFilePath, True)
            End If
            If IO.File.Exists(projectResultFilePath) Then
                clsCommon.DeleteFile(projectResultFilePath, 0)
            End If
        End If

    End Sub

    Public Overrides Sub AfterClose()
        Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
        Dim strHistoryFolderPath As String = IO.Path.Combine(GetHistoyFolderPath(), "backup") '履歴用フォルダ名

        _App.CloseOffice(False)

        Dim strNewStyleName As String = "会報スタイル.dotx"
        Dim quickStyleFilePath = IO.Path.Combine(GetQuickStylesPath(clsCommon.IsStoreOffice), strNewStyleName)
        If IO.File.Exists(quickStyleFilePath) Then
            clsCommon.DeleteFile(quickStyleFilePath, 0)
        End If
        If IO.File.Exists(IO.Path.Combine(strHistoryFolderPath, strNewStyleName)) Then
            clsCommon.DeleteFile(IO.Path.Combine(strHistoryFolderPath, strNewStyleName), 0)
        End If
        Dim templatesNormalFilePath = GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        Dim historyNormalFilePath = IO.Path.Combine(strHistoryFolderPath, "1-14")
        Dim historyNormalAnswerPath = IO.Path.Combine(strHistoryFolderPath, "1-14_Answer")


        ' The answer copy is discarded before the original Normal.dotm is put back; the history
        ' copy itself is left in place.
        If IO.File.Exists(IO.Path.Combine(historyNormalAnswerPath, "Normal.dotm")) Then
            clsCommon.DeleteFile(IO.Path.Combine(historyNormalAnswerPath, "Normal.dotm"), 0)
        End If
        If IO.File.Exists(IO.Path.Combine(historyNormalFilePath, "Normal.dotm")) Then
            clsCommon.CopyFile(IO.Path.Combine(historyNormalFilePath, "Normal.dotm"), templatesNormalFilePath)
        End If

    End Sub

End Class
