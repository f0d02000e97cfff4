' Prepares and cleans up the files for a Word exercise and checks that a building-block entry
' exists. For non-task runs, BeforeProject copies おすすめスイーツ.docm from the resources folder into the
' study folder, and AfterProject closes it in Word and deletes it. AfterProject also closes Office
' and moves Building Blocks Patisserie.dotx out of Word's building-blocks folder: into the history
' backup folder while the exam is running, or into the study folder once it has ended. AfterClose
' then deletes the template from both the building-blocks folder and the backup folder. Mark looks
' through Word's loaded templates for the required entry.
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports MOS365.clsCommon
Imports MOS365.clsMos
Imports MOS365.clsMosBase


Public Class Q4_22
    Inherits Q4_Pj8Base
    ''' <summary>
    ''' log4net logger for this question; Mark writes QE01 on entry, QE02 on exit and QE03 when its
    ''' check throws.
    ''' </summary>
    Private logger As log4net.ILog

    Sub New()
        logger = log4net.LogManager.GetLogger("LQ422")
    End Sub

    Public Overrides Sub BeforeProject(isTask As Boolean)
        MyBase.BeforeProject(isTask)
        ' The exercise document is refreshed only for non-task runs, and overwrite=True replaces
        ' any copy left from an earlier attempt.
        If isTask = False Then
            Dim studyPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)    'デスクトップ\ドキュメント
            Dim resourcePath = GetResourcesFolderPath(4)
            Dim newFileName As String = Path.Combine(studyPath, "おすすめスイーツ.docm")
            Dim oldFileName As String = Path.Combine(resourcePath, "おすすめスイーツ.docm")
            File.Copy(oldFileName, newFileName, True)
        End If
    End Sub

    Public Overrides Sub AfterProject(isTask As Boolean)
        ' Folder where Word keeps building-block templates, chosen by IsStoreOffice; the learner's
        ' saved template is expected here.
        Dim buildingBlocksPath = Path.Combine(GetDocumentBuildingBlocksFolderPath(IsStoreOffice), "Building Blocks Patisserie.dotx")
        Dim studyPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)    'デスクトップ\ドキュメント
        Dim backUpTemplatesFolder As String = Path.Combine(GetHistoyFolderPath(), "backup")
        Dim resultFilePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, "Result")    '結果ファイル
        Dim exam = fomExam
        ' Office is closed without saving before any template or document file below is copied or
        ' deleted.
        _App.CloseOffice(False)
        If Not exam.ExamEnd Then
            ' The backup folder is created only while the exam runs, because only that case writes
            ' into it.
            If Not Directory.Exists(backUpTemplatesFolder) Then
                Directory.CreateDirectory(backUpTemplatesFolder)
            End If
        End If
        Dim destDotmFileName As String = ""
        ' The template is handled outside review, in project review mode, or when question 22
        ' itself is reviewed; otherwise it stays where it is.
        If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 22 Then
            If Not exam.ExamEnd Then
                destDotmFileName = Path.Combine(backUpTemplatesFolder, "Building Blocks Patisserie.dotx")
            Else
                destDotmFileName = Path.Combine(studyPath, "Building Blocks Patisserie.dotx")
            End If
            If File.Exists(buildingBlocksPath) Then
                ' Copying and then deleting moves the template, so it no longer sits in the
                ' building-blocks folder.
                CopyFile(buildingBlocksPath, destDotmFileName)
                DeleteFile(buildingBlocksPath, 0)
            End If
        End If
        ' Once the exam has ended, any copy of the template in the Result folder is removed.
        If exam.ExamEnd Then
            If File.Exists(Path.Combine(resultFilePath, "Building Blocks Patisserie.dotx")) Then
                DeleteFile(Path.Combine(resultFilePath, "Building Blocks Patisserie.dotx"), 0)
            End If
        End If
        If Not isTask Then
            Dim filepath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)    'デスクトップ\ドキュメント
            Dim newFileName As String = Path.Combine(filepath, "おすすめスイーツ.docm")
            If File.Exists(newFileName) Then
                _App.CloseFile()
                File.Delete(newFileName)
            End If
        End If
    End Sub

    Public Overrides Sub AfterClose()
        MyBase.AfterClose()

        ' Any delete error is caught and ignored, so closing goes on even when a file cannot be
        ' removed.
        Dim buildingBlocksPath = Path.Combine(GetDocumentBuildingBlocksFolderPath(IsStoreOffice), "Building Blocks Patisserie.dotx")
        Dim studyPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)    'デスクトップ\ドキュメント
        Dim resourcePath = GetResourcesFolderPath(4)
        Dim backUpTemplatesFolder As String = Path.Combine(GetHistoyFolderPath(), "backup")
        _App.CloseOffice(False)
        Try
            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 22 Then
                Dim destDotmFileName As String = Path.Combine(backUpTemplatesFolder, "Building Blocks Patisserie.dotx")
                If File.Exists(buildingBlocksPath) Then
                    File.Delete(buildingBlocksPath)
                End If
                If File.Exists(destDotmFileName) Then
                    File.Delete(destDotmFileName)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Passes if some loaded template named Building Blocks Patisserie.dotx has an entry named 店名
    ''' whose insert option is wdInsertPage and whose category is ちらし. A later match overwrites an
    ''' earlier one, but any single match is enough.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim result = New clsResult()
        logger.Info("QE01")
        Try
            Dim doc As Document = _Word.App.ActiveDocument
            Dim foundBlock As BuildingBlock = Nothing
            For Each tmpl As Microsoft.Office.Interop.Word.Template In _Word.App.Templates
                If tmpl.Name = "Building Blocks Patisserie.dotx" Then
                    ' BuildingBlockEntries is 1-based, hence 1 To Count.
                    For i As Integer = 1 To tmpl.BuildingBlockEntries.Count
                        If tmpl.BuildingBlockEntries.Item(i).Name = "店名" Then
                            If tmpl.BuildingBlockEntries.Item(i).InsertOptions = WdDocPartInsertOptions.wdInsertPage Then
                                If tmpl.BuildingBlockEntries.Item(i).Category.Name = "ちらし" Then
                                    foundBlock = tmpl.BuildingBlockEntries.Item(i)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            result.AddResult(Not IsNothing(foundBlock))
            doc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            ' Any COM or lookup error counts as a fail instead of propagating.
            result.AddResult(False)
        End Try
        logger.Info("QE02")
        Return result.IsRight
    End Function
End Class
