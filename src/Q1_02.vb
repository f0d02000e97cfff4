' Manages the "Building Blocks Food.dotx" template for this Word task and grades it. After a task,
' while the exam is still running, the template is moved from Word's building-blocks folder into
' the history backup folder. At exam end it is deleted from the building-blocks folder and from
' the Result folder. AfterClose removes the template from the building-blocks folder and the
' backup when the review condition holds. Mark looks through Word's loaded templates for one quick
' part entry. Office is closed before the file steps, and exceptions inside the two file-handling
' Try blocks are discarded without logging.
Imports Microsoft.Office.Interop

Public Class Q1_02
    Inherits Q1_Pj1Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ102")

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub AfterProject(isTask As Boolean)
        Dim resFolderPath As String = ""
        Dim saveFolderPath As String = ""
        Dim ansFolderPath As String = ""

        _App.CloseOffice(False)
        Try
            ' The base step runs before the early return, so it happens for non-task projects too;
            ' only the template handling below is specific to tasks.
            MyBase.AfterProject(isTask)

            If isTask = False Then
                Return
            End If
            Dim exam As fomExam = My.Forms.fomExam
            saveFolderPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            resFolderPath = clsMosBase.GetHistoyFolderPath()
            resFolderPath = IO.Path.Combine(resFolderPath, "backup")
            ansFolderPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

            _App.CloseOffice(False)
            Dim bbWdFullName As String = "Building Blocks Food.dotx"
            Dim bbWdFullPath As String = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), bbWdFullName)
            Dim bbResFullPath As String = IO.Path.Combine(resFolderPath, bbWdFullName)
            ' While the exam is running, the template is copied to backup first and deleted only
            ' afterwards, so the backup exists before the original is gone. If the copy call
            ' throws, the Catch skips the delete and the original stays where it is.
            If exam.ExamEnd = False Then
                If (IO.File.Exists(bbWdFullPath)) Then
                    clsCommon.CopyFile(bbWdFullPath, bbResFullPath)
                    clsCommon.DeleteFile(bbWdFullPath, 0)
                End If
            Else
                If (IO.File.Exists(bbWdFullPath)) Then
                    clsCommon.DeleteFile(bbWdFullPath, 0)  '終了の場合は削除する
                End If
                ' At exam end the template is also removed from the Result folder; the backup copy
                ' is left alone here and is handled by AfterClose.
                Dim bbAnsFullPath As String = IO.Path.Combine(ansFolderPath, bbWdFullName)
                If (IO.File.Exists(bbAnsFullPath)) Then
                    clsCommon.DeleteFile(bbAnsFullPath, 0)
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Sub AfterClose()
        ' These paths are computed outside the Try, so a failure in the path helpers reaches the
        ' caller instead of being discarded.
        Dim saveFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

        Dim resFolderPath As String = clsMosBase.GetResourcesFolderPath(1)
        Dim backupFolderPath As String = clsMosBase.GetHistoyFolderPath()
        backupFolderPath = IO.Path.Combine(backupFolderPath, "backup")

        Try
            MyBase.AfterClose()
            _App.CloseOffice(False)
            '更新確認
            If _IsReview = False OrElse
               fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse
               _ExamQuest.QuestNo = 2 Then

                ' Cleanup runs when not in review, when reviewing in Project mode, or when the
                ' quest number is 2. The template is then deleted from both Word's building-blocks
                ' folder and the backup folder, so no copy from this task remains after closing.
                Dim bbWdFullPath As String = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), "Building Blocks Food.dotx")
                Dim bbbkFullPath As String = IO.Path.Combine(backupFolderPath, "Building Blocks Food.dotx")

                If IO.File.Exists(bbWdFullPath) Then
                    IO.File.Delete(bbWdFullPath)
                End If
                If IO.File.Exists(bbbkFullPath) Then
                    IO.File.Delete(bbbkFullPath)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns tkResult.IsRight over the single result added. The check passes only when no "著作権表示"
    ''' entry of type "クイック パーツ" is found in a loaded template named "Building Blocks Food.dotx",
    ''' and that includes the case where the template is not loaded at all.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim tkResult As clsResult = New clsResult
        logger.Info("QE01")

        Try
            Dim wdDoc As Word.Document = _Word.App.ActiveDocument
            Dim noCopyrightQuickPart As Boolean = True

            For Each template As Word.Template In _Word.App.Templates
                If template.Name = "Building Blocks Food.dotx" Then
                    ' BuildingBlockEntries is a COM collection indexed from 1 to Count, hence the
                    ' loop bounds; an empty collection skips the loop and leaves the flag True.
                    For i As Integer = 1 To template.BuildingBlockEntries.Count
                        If template.BuildingBlockEntries.Item(i).Name = "著作権表示" Then
                            If template.BuildingBlockEntries.Item(i).Type.Name = "クイック パーツ" Then
                                noCopyrightQuickPart = False
                            End If
                        End If
                    Next
                End If
            Next

            tkResult.AddResult(noCopyrightQuickPart)

            ' The undo history is cleared only after a scan that raised no exception; any earlier
            ' exception skips this and records a False result instead.
            wdDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            tkResult.AddResult(False)

        End Try
        logger.Info("QE02")
        Return tkResult.IsRight
    End Function

End Class
