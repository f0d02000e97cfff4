''' <summary>
''' Saves, restores and cleans up Word's Normal.dotm template around this task. After a task during
''' the exam, the learner's current Normal.dotm is stored in backup "1-03_Answer" and is then
''' overwritten by the copy in backup "1-03". At exam end it is overwritten by the study folder's
''' "1-03\Normal.dotm", and the "1-03" and "1-03_Answer" folders under both backup and Result are
''' deleted. AfterClose, when the review condition holds, drops the saved answer copy and restores
''' backup "1-03" into place. Both methods close Office before touching the template file.
''' </summary>
Public Class Q1_03
    Inherits Q1_Pj1Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ103")

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub AfterProject(isTask As Boolean)
        Dim resFolderPath As String = ""
        Dim saveFolderPath As String = ""
        Dim ansFolderPath As String = ""


        _App.CloseOffice(False)
        Try
            ' The base step runs for every project; the Normal.dotm handling that follows applies
            ' only to tasks.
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

            Dim NormalFullPath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
            Dim saveFolder1_03 As String = IO.Path.Combine(ansFolderPath, "1-03")
            Dim saveFolder1_03_Answer As String = IO.Path.Combine(ansFolderPath, "1-03_Answer")
            Dim resFolder1_03 As String = IO.Path.Combine(resFolderPath, "1-03")
            Dim resFolder1_03_Answer As String = IO.Path.Combine(resFolderPath, "1-03_Answer")
            Dim sourceFullPath As String = ""

            ' Mid-exam, the learner's current Normal.dotm is kept in backup "1-03_Answer". If that
            ' folder is missing, Copy throws and the Catch logs it and skips every later step.
            If exam.ExamEnd = False Then
                If IO.File.Exists(NormalFullPath) = True Then
                    IO.File.Copy(NormalFullPath, IO.Path.Combine(resFolder1_03_Answer, "Normal.dotm"), True)
                End If
            End If
            ' During the exam the source is backup "1-03\Normal.dotm"; at exam end it is
            ' "1-03\Normal.dotm" under the study folder. In either case a missing source skips the
            ' copy below and leaves the current Normal.dotm untouched.
            If exam.ExamEnd = False Then
                sourceFullPath = IO.Path.Combine(resFolder1_03, "Normal.dotm")

            Else
                sourceFullPath = IO.Path.Combine(saveFolderPath, "1-03\Normal.dotm")
            End If

            'コピー
            If IO.File.Exists(sourceFullPath) = True Then
                ' Overwriting with True replaces the live Normal.dotm. This step must come after
                ' the answer backup above, or the learner's template would be replaced before it
                ' had been saved.
                IO.File.Copy(sourceFullPath, NormalFullPath, True)
            End If
            ' Exam-end cleanup runs only after the restore, so the study-folder source has already
            ' been used when deletion starts. saveFolder1_03 and saveFolder1_03_Answer are under
            ' the Result folder, so the study folder's own copy is kept.
            If exam.ExamEnd = True Then
                If IO.Directory.Exists(resFolder1_03) Then
                    IO.Directory.Delete(resFolder1_03, True)
                End If
                If IO.Directory.Exists(resFolder1_03_Answer) Then
                    IO.Directory.Delete(resFolder1_03_Answer, True)
                End If
                If IO.Directory.Exists(saveFolder1_03) Then
                    IO.Directory.Delete(saveFolder1_03, True)
                End If
                If IO.Directory.Exists(saveFolder1_03_Answer) Then
                    IO.Directory.Delete(saveFolder1_03_Answer, True)
                End If
            End If

        Catch ex As Exception
            ' Unlike AfterClose, this Catch logs the full exception as an error; any steps after
            ' the failing one are skipped.
            logger.Error(ex.ToString)
        End Try

    End Sub

    Public Overrides Sub AfterClose()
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
               _ExamQuest.QuestNo = 3 Then
                ' Runs when not in review, when reviewing in Project mode, or when the quest
                ' number is 3.
                Dim NormalFullPath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)

                'Normal検出
                Dim resFolder1_03 As String = IO.Path.Combine(backupFolderPath, "1-03")
                Dim resFolder1_03_Answer As String = IO.Path.Combine(backupFolderPath, "1-03_Answer")

                ' The stored answer copy is discarded first, and then backup "1-03\Normal.dotm"
                ' overwrites the live template; the backup "1-03" folder itself is left in place.
                If IO.File.Exists(IO.Path.Combine(resFolder1_03_Answer, "Normal.dotm")) = True Then
                    IO.File.Delete(IO.Path.Combine(resFolder1_03_Answer, "Normal.dotm"))
                End If
                'Normal検出
                If IO.File.Exists(IO.Path.Combine(resFolder1_03, "Normal.dotm")) = True Then
                    IO.File.Copy(IO.Path.Combine(resFolder1_03, "Normal.dotm"), NormalFullPath, True)
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
