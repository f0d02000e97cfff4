''' <summary>
''' Project 2 setup and teardown: Normal.dotm for 1-06, plus the "英語学習配色.xml" theme colors and the
''' "Building Blocks English.dotx" file used by questions 6, 7 and 9.
''' </summary>
Public Class Q1_06
    Inherits Q1_Pj2Base
    ''' <summary>
    ''' Used only by the Catch in AfterClose, where each exception is logged as its full ToString
    ''' text instead of being rethrown.
    ''' </summary>
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ106")

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Only non-task runs set the APA style, and only after the base preparation has run.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        MyBase.BeforeProject(isTask)
        If Not isTask Then
            ' Word's ActiveDocument raises an error when no document is open, so this step depends
            ' on the base preparation leaving a document open in _Word.App.
            Dim wdDoc As Microsoft.Office.Interop.Word.Document = _Word.App.ActiveDocument
            wdDoc.Bibliography.BibliographyStyle = "APA"
        End If
    End Sub
    ''' <summary>
    ''' This override has no Try, so any file error reaches the caller.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        Dim saveFolderPath As String = ""
        Dim resFolderPath As String = ""
        Dim ansFolderPath As String = ""

        ' At exam end this desktop study folder supplies the Normal.dotm that is restored, from
        ' its "1-06" subfolder.
        saveFolderPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim saveSharedFolder As String = clsMosBase.GetResourcesFolderPath(1)
        resFolderPath = clsMosBase.GetHistoyFolderPath()
        ' The "backup" folder under the history folder holds the "1-06" and "1-06_Answer" folders
        ' and the backed-up theme-colors and building-blocks files.
        resFolderPath = IO.Path.Combine(resFolderPath, "backup")
        ' The "Result" folder under the study documents folder is cleaned only at exam end.
        ansFolderPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
        Dim exam As fomExam = My.Forms.fomExam

        Dim resFolder1_06 As String = "1-06"
        Dim resFolder1_06_Answer As String = "1-06_Answer"

        Dim NormalFullPath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        Dim resFolder1_06Path As String = IO.Path.Combine(resFolderPath, resFolder1_06)
        Dim resFolder1_06_AnswerPath As String = IO.Path.Combine(resFolderPath, resFolder1_06_Answer)
        Dim sourcePath As String = ""
        ' Word is closed before any template file is touched, so the copies and deletes below do
        ' not act on a Normal.dotm that Word still has open.
        _App.CloseOffice(False)
        'NORMAL
        If exam.ExamEnd = False Then
            If IO.File.Exists(NormalFullPath) = True Then
                ' Mid-exam, the learner's current Normal.dotm is saved into "1-06_Answer",
                ' replacing any earlier copy. File.Copy throws if that folder is missing, and with
                ' no Try here the error reaches the caller.
                IO.File.Copy(NormalFullPath, IO.Path.Combine(resFolder1_06_AnswerPath, "Normal.dotm"), True)
            End If
        End If
        ' The source is chosen by exam state. Mid-exam it is backup\1-06\Normal.dotm. At exam end
        ' it is the study folder's 1-06\Normal.dotm.
        If exam.ExamEnd = False Then
            sourcePath = IO.Path.Combine(resFolder1_06Path, "Normal.dotm")
        Else
            sourcePath = IO.Path.Combine(saveFolderPath, "1-06\Normal.dotm")
        End If

        'コピー
        If IO.File.Exists(sourcePath) = True Then
            ' If the chosen source is missing, the learner's Normal.dotm is left in place.
            IO.File.Copy(sourcePath, NormalFullPath, True)
        End If
        If exam.ExamEnd AndAlso IO.Directory.Exists(resFolder1_06_AnswerPath) = True Then
            ' The answer copy is no longer needed once the exam has ended, so the whole folder and
            ' its contents are removed.
            IO.Directory.Delete(resFolder1_06_AnswerPath, True)
        End If
        If exam.ExamEnd Then
            ' Both result folders are checked and removed on their own, so either one may already
            ' be absent.
            Dim ans1_06Path As String = IO.Path.Combine(ansFolderPath, resFolder1_06)
            Dim ans1_06_AnswerPath As String = IO.Path.Combine(ansFolderPath, resFolder1_06_Answer)
            If IO.Directory.Exists(ans1_06Path) Then
                IO.Directory.Delete(ans1_06Path, True)
            End If
            If IO.Directory.Exists(ans1_06_AnswerPath) Then
                IO.Directory.Delete(ans1_06_AnswerPath, True)
            End If
        End If
        ' Building-block and theme-color handling runs only for non-task runs.
        If isTask = False Then
            ' These names must match the ones used in AfterClose, which removes the same files for
            ' questions 7 and 9.
            Dim bbWdFullName As String = "Building Blocks English.dotx"
            Dim thColorsFullName As String = "英語学習配色.xml"
            Dim bbFullPath As String = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), bbWdFullName)
            Dim bbResFullPath As String = IO.Path.Combine(resFolderPath, bbWdFullName)
            Dim thColorsFullPath As String = IO.Path.Combine(clsMos.GetDocumentThemesThemeColorsPath(clsCommon.IsStoreOffice), thColorsFullName)
            Dim thColorsResFullPath As String = IO.Path.Combine(resFolderPath, thColorsFullName)


            ' Mid-exam, both files are backed up before either is deleted. At exam end, only the
            ' building-blocks file is removed from Word's folder, while both copies in Result are
            ' deleted.
            If Not exam.ExamEnd Then
                If IO.File.Exists(bbFullPath) = True Then
                    ' Each file is checked on its own, so a missing building-blocks file does not
                    ' stop the theme colors from being backed up.
                    clsCommon.CopyFile(bbFullPath, bbResFullPath)
                End If

                If IO.File.Exists(thColorsFullPath) = True Then
                    clsCommon.CopyFile(thColorsFullPath, thColorsResFullPath)
                End If
                If IO.File.Exists(bbFullPath) = True Then
                    clsCommon.DeleteFile(bbFullPath, 0)
                End If
                If IO.File.Exists(thColorsFullPath) = True Then
                    clsCommon.DeleteFile(thColorsFullPath, 0)
                End If

            Else
                If IO.File.Exists(bbFullPath) Then
                    clsCommon.DeleteFile(bbFullPath, 0)
                End If
                ' These Result copies are removed with IO.File.Delete directly, not with
                ' clsCommon.DeleteFile.
                Dim bbAnsFullPath As String = IO.Path.Combine(ansFolderPath, bbWdFullName)
                Dim thColorsAnsFullPath As String = IO.Path.Combine(ansFolderPath, thColorsFullName)
                If IO.File.Exists(bbAnsFullPath) Then
                    IO.File.Delete(bbAnsFullPath)
                End If
                If IO.File.Exists(thColorsAnsFullPath) Then
                    IO.File.Delete(thColorsAnsFullPath)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Three separate cleanups keyed to questions 6, 7 and 9. Each also runs when not reviewing, or
    ''' when reviewing the whole project.
    ''' </summary>
    Public Overrides Sub AfterClose()
        Dim saveFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim saveSharedFolder As String = clsMosBase.GetResourcesFolderPath(1)
        Dim backupFolderPath As String = clsMosBase.GetHistoyFolderPath()
        backupFolderPath = IO.Path.Combine(backupFolderPath, "backup")

        Try
            ' The base cleanup runs inside the Try. If it throws, the three blocks below are
            ' skipped and only the log entry remains.
            MyBase.AfterClose()

            '更新確認
            If _IsReview = False OrElse
               fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse
               _ExamQuest.QuestNo = 6 Then
                ' This block runs when not reviewing, when reviewing the whole project, or when
                ' question 6 is reviewed. For example, reviewing question 7 alone skips this block
                ' and runs only the theme-colors block.
                Dim NormalFullPath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)

                'Normal検出
                Dim resFolder1_06 As String = IO.Path.Combine(backupFolderPath, "1-06")
                Dim resFolder1_06_Answer As String = IO.Path.Combine(backupFolderPath, "1-06_Answer")

                ' The learner's copy is discarded, then the "1-06" backup is restored as
                ' Normal.dotm.
                If IO.File.Exists(IO.Path.Combine(resFolder1_06_Answer, "Normal.dotm")) Then
                    ' This removes the learner's copy that AfterProject saved into "1-06_Answer"
                    ' during the exam.
                    IO.File.Delete(IO.Path.Combine(resFolder1_06_Answer, "Normal.dotm"))
                End If
                'Normal検出
                If IO.File.Exists(IO.Path.Combine(resFolder1_06, "Normal.dotm")) Then
                    ' The backup file is copied, not moved, so the "1-06" copy stays available for
                    ' a later restore.
                    IO.File.Copy(IO.Path.Combine(resFolder1_06, "Normal.dotm"), NormalFullPath, True)
                End If
            End If
            If _IsReview = False OrElse
               fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse
               _ExamQuest.QuestNo = 7 Then
                Dim thColorsFullName As String = "英語学習配色.xml"
                Dim thColorsFullPath As String = IO.Path.Combine(clsMos.GetDocumentThemesThemeColorsPath(clsCommon.IsStoreOffice), thColorsFullName)
                ' This is the backup that AfterProject makes mid-exam. Deleting it here means the
                ' file is not put back into Word's folder.
                Dim thColorsResFullPath As String = IO.Path.Combine(backupFolderPath, thColorsFullName)
                ' The theme-colors file is deleted from Word's folder and from the backup, with no
                ' restore.
                If IO.File.Exists(thColorsFullPath) Then
                    IO.File.Delete(thColorsFullPath)
                End If
                If IO.File.Exists(thColorsResFullPath) Then
                    IO.File.Delete(thColorsResFullPath)
                End If
            End If

            If _IsReview = False OrElse
               fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse
               _ExamQuest.QuestNo = 9 Then
                ' The same "Building Blocks English.dotx" name is used in Word's building-blocks
                ' folder and in the backup folder.
                Dim bbWdFullPath As String = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), "Building Blocks English.dotx")
                Dim bbResFullPath As String = IO.Path.Combine(backupFolderPath, "Building Blocks English.dotx")
                Dim bbSharedFullPath As String = IO.Path.Combine(saveSharedFolder, "Building Blocks English.dotx")

                ' The building-blocks file is deleted from Word's folder and from the backup.
                If IO.File.Exists(bbWdFullPath) Then
                    ' Here the building-blocks files go through clsCommon.DeleteFile, while the
                    ' theme-colors files above use IO.File.Delete.
                    clsCommon.DeleteFile(bbWdFullPath, 0)
                End If
                If IO.File.Exists(bbResFullPath) Then
                    clsCommon.DeleteFile(bbResFullPath, 0)
                End If

            End If
        Catch ex As Exception
            ' A failure in one block ends the method at once. For example, an error while copying
            ' Normal.dotm skips the theme-colors and building-blocks cleanup, and the exception is
            ' logged, not rethrown.
            logger.Error(ex.ToString)
        End Try
    End Sub
End Class
