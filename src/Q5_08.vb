' Backs up, removes and grades a Word building-blocks template for one question. After a task,
' AfterProject closes Office. While the exam is still running, it copies the template from the
' building-blocks folder into a backup subfolder of the history folder; it then deletes the
' template from the building-blocks folder either way. AfterClose runs the base cleanup, then
' deletes both the live template and its backup, but only outside review, in project review, or
' when question 8 is reviewed. Mark passes when any loaded template holds the expected building
' block entry.
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Public Class Q5_08
    Inherits Q5_Pj4Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ508")

    Public Overrides Sub AfterProject(isTask As Boolean)
        ' Does nothing unless isTask is True.
        If isTask Then
            Dim sStudyDocumentsFilderPath As String = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                clsMos._StudyDocumentsFolderName,
                clsMos._StudyFolderName)

            Dim historyFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
            Dim backupFileName As String = "Building Blocks Volunteer.dotx"
            Dim backupFilePath As String = Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), backupFileName)
            Dim resultFolderPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
            Dim copiedFileName As String = "Building Blocks Volunteer.dotx"
            Dim copiedFilePath As String = Path.Combine(historyFolderPath, copiedFileName)
            Dim exam = fomExam
            ' Office is closed before the template file is copied or deleted.
            _App.CloseOffice(False)
            ' The template is kept in history\backup only while the exam is still running; once
            ' the exam has ended it is deleted without a copy.
            If exam.ExamEnd = False Then
                If Directory.Exists(historyFolderPath) = False Then
                    Directory.CreateDirectory(historyFolderPath)
                End If
                If File.Exists(backupFilePath) Then
                    clsCommon.CopyFile(backupFilePath, copiedFilePath)
                End If
            End If
            ' The building-blocks copy is removed in both cases, so the next question starts
            ' without this template.
            If File.Exists(backupFilePath) Then
                clsCommon.DeleteFile(backupFilePath, 0)
            End If
        End If
    End Sub

    Public Overrides Sub AfterClose()
        Dim sStudyDocumentsFilderPath As String = Path.Combine(
           Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
           clsMos._StudyDocumentsFolderName,
           clsMos._StudyFolderName)

        Dim historyFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
        Dim backupFileName As String = "Building Blocks Volunteer.dotx"
        Dim backupFilePath As String = Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), backupFileName)

        ' Base cleanup runs first; the deletes below are wrapped so that any file error is
        ' swallowed and closing continues.
        MyBase.AfterClose()
        Try
            ' Cleanup is skipped in review mode unless the review covers the whole project or this
            ' is question 8; for example, reviewing question 9 alone leaves both files in place.
            If Me._IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse (_ExamQuest.QuestNo = 8) Then
                ' Both the live template and its history backup are deleted, so no copy outlives
                ' the closed question.
                If File.Exists(backupFilePath) Then
                    File.Delete(backupFilePath)
                End If
                If File.Exists(Path.Combine(historyFolderPath, backupFileName)) Then
                    File.Delete(Path.Combine(historyFolderPath, backupFileName))
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Function Mark() As Boolean
        'QE01 = {0}
        Dim ret As New clsResult()

        logger.Info("QE01")

        'main
        Try
            Dim doc As Document = _Word.App.ActiveDocument
            Dim buildingBlock As BuildingBlock = Nothing
            ' Every loaded template is scanned. An entry counts only when the template file name,
            ' entry name, description and gallery type all match the expected strings, and the
            ' last match found is kept.
            For Each itemTemplate As Template In _Word.App.Templates
                For i As Integer = 1 To itemTemplate.BuildingBlockEntries.Count
                    If itemTemplate.Name = "Building Blocks Volunteer.dotx" Then
                        If itemTemplate.BuildingBlockEntries.Item(i).Name = "タイトル" Then
                            If itemTemplate.BuildingBlockEntries.Item(i).Description = "登録フォームのタイトル" Then
                                If itemTemplate.BuildingBlockEntries.Item(i).Type.Name = "クイック パーツ" Then
                                    buildingBlock = itemTemplate.BuildingBlockEntries.Item(i)
                                End If
                            End If
                        End If
                    End If
                Next
            Next
            ' A single result: true when any matching entry was found, false for none.
            ret.AddResult(Not IsNothing(buildingBlock))
            ' The undo history is cleared after grading.
            doc.UndoClear()


        Catch ex As Exception
            ' Any COM or lookup error counts as a failed check.
            logger.Info("QE03")
            ret.AddResult(False)
        End Try


        'QE02 = {0}
        logger.Info("QE02")
        Return ret.IsRight
    End Function
End Class
