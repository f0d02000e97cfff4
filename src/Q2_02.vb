' Handles a building-block exercise. For a task, BeforeProject moves the Word selection, and
' AfterProject then moves Building Blocks Taiken.dotx out of Word's building blocks folder into
' the backup or study folder. Mark searches the loaded templates for an entry named 連絡先 in
' category 事務課. AfterClose deletes both the live template and its backup when the close applies to
' question 2, so the entry is gone before the next run.
Imports System.IO
Imports log4net
Imports Word = Microsoft.Office.Interop.Word
Public Class Q2_02 : Inherits Q2_Pj1Base
    ''' <summary>
    ''' Logger named LQ202, used only by Mark for its QE codes.
    ''' </summary>
    Dim logger As ILog = LogManager.GetLogger("LQ202")
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Called before opening a project
    ''' </summary>
    ''' <param name="isTask">Task or Project</param>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            'Base Call
            MyBase.BeforeProject(isTask)

            ' Only a task continues past the base setup.
            If isTask = False Then Return

            'Base Call
            MyBase.BeforeProject(isTask)

            ' Move the selection in the Word document.
            Dim objWordSelection As Word.Selection = _Word.App.Selection
            ' Unit 1 is wdCharacter, so this collapses the selection and moves it one character.
            objWordSelection.Move(1)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Called after saving a Project
    ''' </summary>
    ''' <param name="isTask">Task or Project</param>
    Public Overrides Sub AfterProject(isTask As Boolean)
        ' Office is closed first so Word has released the building block template before it is
        ' copied and deleted.
        _App.CloseOffice(False)

        'Base Call
        Try
            ' Exceptions in this method are discarded without logging.
            MyBase.AfterProject(isTask)

            Dim form As fomExam = My.Forms.fomExam
            Dim studyFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim backupFolder As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            Dim studyOutputFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

            ' A project stops here, so the template move below runs only for a task.
            If isTask = False Then Return

            _App.CloseOffice(False)

            Dim sourceFileName As String
            Dim sourceFile As String
            Dim destFile As String

            sourceFileName = "Building Blocks Taiken.dotx"

            sourceFile = Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), sourceFileName)

            If form.ExamEnd = False Then
                destFile = Path.Combine(backupFolder, sourceFileName)
            Else
                destFile = Path.Combine(studyFolder, sourceFileName)
            End If

            ' Copied and then deleted, which moves the file. The destination is backupFolder
            ' during the exam and the study folder after it.
            If File.Exists(sourceFile) Then
                clsCommon.CopyFile(sourceFile, destFile)
                clsCommon.DeleteFile(sourceFile, 0)
            End If

            destFile = Path.Combine(studyOutputFolder, sourceFileName)
            ' At exam end the copy in the Result folder is removed as well.
            If form.ExamEnd = True Then
                If File.Exists(destFile) Then clsCommon.DeleteFile(destFile, 0)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Called after closing a project
    ''' </summary>
    Public Overrides Sub AfterClose()
        'Base Call
        Try
            MyBase.AfterClose()

            Dim studyFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim folderPath As String = clsMosBase.GetResourcesFolderPath(2)
            Dim backupFolder As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

            _App.CloseOffice(False)
            ' Runs when not reviewing, when reviewing the whole project, or when reviewing
            ' question 2. Both the installed template and its backup are deleted, and errors are
            ' swallowed silently.
            If _IsReview = False OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 2 Then
                Dim sourceFile As String
                Dim destFile As String

                sourceFile = Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), "Building Blocks Taiken.dotx")
                destFile = Path.Combine(backupFolder, "Building Blocks Taiken.dotx")

                If File.Exists(sourceFile) = True Then
                    clsCommon.DeleteFile(sourceFile, 0)
                End If

                If File.Exists(destFile) = True Then
                    clsCommon.DeleteFile(destFile, 0)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Passes the single check only if a loaded template named Building Blocks Taiken.dotx holds an
    ''' entry named 連絡先 whose category is 事務課. If several match, the last one is kept, but only its
    ''' existence is tested.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim objResult As New clsResult
        logger.Info("QE01")
        Try
            Dim doc As Word.Document = _Word.App.ActiveDocument
            Dim bb As Word.BuildingBlock = Nothing

            For Each tmp As Word.Template In _Word.App.Templates
                If tmp.Name = "Building Blocks Taiken.dotx" Then

                    ' BuildingBlockEntries is 1-based, hence 1 To Count.
                    For index As Integer = 1 To tmp.BuildingBlockEntries.Count
                        If tmp.BuildingBlockEntries.Item(index).Name = "連絡先" Then
                            If tmp.BuildingBlockEntries.Item(index).Category.Name = "事務課" Then
                                bb = tmp.BuildingBlockEntries.Item(index)
                            End If
                        End If
                    Next
                End If
            Next

            objResult.AddResult(Not IsNothing(bb))

            doc.UndoClear()
        Catch ex As Exception
            ' Any COM or lookup failure adds one False result.
            logger.Warn("QE03")
            objResult.AddResult(False)
        End Try
        logger.Info("QE02")
        Return objResult.IsRight
    End Function

End Class
