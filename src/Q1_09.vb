' Manages the Word building blocks template "Building Blocks English.dotx" around a question, and
' grades whether the candidate created one specific quick part in it. When a task project finishes
' for question numbers 6 to 9, AfterProject closes Office. It then backs up and removes the
' template while the exam is running, or only removes it once the exam has ended, and it clears
' any copy in the Result folder. AfterClose removes the template and its backup after the base
' cleanup. Mark reads the templates loaded in the running Word instance, so it needs Word open
' with the template loaded.
Imports System.IO
Imports log4net
Imports Microsoft.Office.Interop

Public Class Q1_09
    Inherits Q1_Pj2Base

    ''' <summary>
    ''' Logger named "LQ109"; grading writes the QE01, QE02 and QE03 markers through it.
    ''' </summary>
    Private logger As ILog = LogManager.GetLogger("LQ109")

    Public Sub New()

    End Sub

    Public Overrides Sub AfterProject(isTask As Boolean)
        If isTask Then
            Dim path As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim resourcesPath As String = clsMosBase.GetResourcesFolderPath(1)
            Dim strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            ' Only question numbers 6 to 9 touch the template; for example, QuestNo 5 or 10 leaves
            ' every file as it is.
            If (_ExamQuest.QuestNo >= 6 AndAlso _ExamQuest.QuestNo <= 9) Then
                Dim buildingBlockFileName As String = "Building Blocks English.dotx"
                Dim buildingBlockFilePath As String = System.IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), buildingBlockFileName)
                Dim buildingBlockBackupFilePath As String = System.IO.Path.Combine(strHistoryFolderPath, buildingBlockFileName)
                Dim exam = fomExam
                ' Office is shut down here, before the template below is copied or deleted.
                _App.CloseOffice(False)

                ' While the exam is still running, the template is copied into the history backup
                ' folder before it is deleted; after the exam ends it is deleted with no backup.
                If (Not exam.ExamEnd) Then
                    If File.Exists(buildingBlockFilePath) Then
                        Call clsCommon.CopyFile(buildingBlockFilePath, buildingBlockBackupFilePath)
                    End If

                    If File.Exists(buildingBlockFilePath) Then
                        Call clsCommon.DeleteFile(buildingBlockFilePath, 0)
                    End If
                Else
                    ' リセット
                    If File.Exists(buildingBlockFilePath) Then
                        Call clsCommon.DeleteFile(buildingBlockFilePath, 0)
                    End If
                End If


                ' The Result folder under the study documents folder may hold its own copy of the
                ' template, which is removed whenever it is present.
                Dim buildingBlockFileResultPath = System.IO.Path.Combine(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result"), buildingBlockFileName)
                If File.Exists(buildingBlockFileResultPath) Then
                    File.Delete(buildingBlockFileResultPath)
                End If
            End If
        End If
    End Sub

    Public Overrides Sub AfterClose()
        Dim path As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim resourcesPath As String = clsMosBase.GetResourcesFolderPath(1)
        Dim strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Try
            MyBase.AfterClose()
            ' Cleanup runs outside review, in project review mode, or for question 9 in any mode;
            ' other review cases keep the template and its backup.
            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 9 Then
                Dim buildingBlockFileName As String = "Building Blocks English.dotx"
                Dim buildingBlockFilePath As String = System.IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), buildingBlockFileName)
                Dim buildingBlockBackupFilePath As String = System.IO.Path.Combine(strHistoryFolderPath, buildingBlockFileName)
                Dim buildingBlockResourcesFilePath As String = System.IO.Path.Combine(resourcesPath, buildingBlockFileName)
                If File.Exists(buildingBlockFilePath) Then
                    Call clsCommon.DeleteFile(buildingBlockFilePath, 0)
                End If
                If File.Exists(buildingBlockBackupFilePath) Then
                    Call clsCommon.DeleteFile(buildingBlockBackupFilePath, 0)
                End If
            End If
        Catch ex As Exception
            ' Failures are only logged, so a locked or missing file does not stop the close
            ' sequence.
            logger.Error(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' 採点
    ''' </summary>
    Protected Overrides Function Mark() As Boolean

        Dim result = New clsResult()

        logger.Info("QE01")

        Try

            Dim oDoc = _Word.App.ActiveDocument

            Dim findFlag = False
            Dim oBuildingBlocks = _Word.App.Templates
            Dim foundBuildingBlock As Word.BuildingBlock = Nothing

            ' Scans every template loaded in Word for the building blocks file;
            ' BuildingBlockEntries is a 1-based COM collection, hence the loop from 1 to Count.
            For Each template As Word.Template In _Word.App.Templates
                If template.Name = "Building Blocks English.dotx" Then

                    For i As Integer = 1 To template.BuildingBlockEntries.Count
                        ' An entry counts only if its name, gallery type name, category name and
                        ' description all match; if several entries match, the last one found is
                        ' kept.
                        If template.BuildingBlockEntries.Item(i).Name = "横浜校" Then
                            If template.BuildingBlockEntries.Item(i).Type.Name = "クイック パーツ" Then
                                If template.BuildingBlockEntries.Item(i).Category.Name = "学校一覧" Then
                                    If template.BuildingBlockEntries.Item(i).Description = "横浜校の連絡先" Then
                                        foundBuildingBlock = template.BuildingBlockEntries.Item(i)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next


            ' Two results are added in order: whether the matching entry exists, then what
            ' isInnerParts returns for the template name, the entry name and the attribute list.
            result.AddResult(Not IsNothing(foundBuildingBlock))
            Dim attribs = New List(Of String)
            attribs.Add("テキスト ボックス")
            attribs.Add("横浜校")

            result.AddResult(isInnerParts("Building Blocks English.dotx", "横浜校", attribs, Nothing))

            Call oDoc.UndoClear()

        Catch ex As Exception
            logger.Warn("QE03")

            ' Any COM or lookup failure adds a False result instead of propagating the exception.
            result.AddResult(False)
        End Try

        logger.Info("QE02")

        Return result.IsRight
    End Function

End Class
