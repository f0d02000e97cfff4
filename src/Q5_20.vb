' Checks that Word's AutoRecover save interval is set to 5 minutes, while putting back the
' interval found before the exercise. BeforeProject records that interval in one text file the
' first time, then restores an earlier answer from a second file or else starts the option at 10.
' AfterProject saves the current interval as the answer during the exam and then restores the
' recorded value. Both file paths switch between a backup history folder and the desktop study
' folder according to ExamEnd.
Imports log4net
Imports Microsoft.Office.Interop
Imports System.Environment

''' <summary>
''' ドキュメントの保存を5分間隔で常に行われるように設定してください。
''' </summary>
''' <remarks></remarks>
Public Class Q5_20
    Inherits Q5_Pj7Base
    Dim logger As ILog = LogManager.GetLogger("LQ520")

    ''' <summary>
    ''' During the exam both files live here; after ExamEnd the study-folder path below is used
    ''' instead.
    ''' </summary>
    Dim strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    Dim path As String = IO.Path.Combine(GetFolderPath(SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    Dim filenameReg As String = "regiq5-7-1_SaveInterval" & ".txt"
    Dim motoInterval As String = "user_regiq5-7-1moto_SaveInterval" & ".txt"
    Dim tmpExamFileFullNameReg As String = ""
    Dim tmpExamFileFullNameReg1 As String = ""

    ''' <summary>
    ''' Each exception is swallowed, so a failing step silently skips every step after it.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)

            clsWordQuest.ClearFindOption(_Word.App)
            Dim opts As Word.Options = _Word.App.Options
            Dim frm As fomExam = My.Forms.fomExam
            Dim keepExists As Boolean = False

            If Not frm.ExamEnd AndAlso Not IO.Directory.Exists(strHistoryFolderPath) Then
                IO.Directory.CreateDirectory(strHistoryFolderPath)
            End If

            If Not frm.ExamEnd Then
                tmpExamFileFullNameReg = IO.Path.Combine(strHistoryFolderPath, filenameReg)
                tmpExamFileFullNameReg1 = IO.Path.Combine(strHistoryFolderPath, motoInterval)
            Else
                tmpExamFileFullNameReg = IO.Path.Combine(path, filenameReg)
                tmpExamFileFullNameReg1 = IO.Path.Combine(path, motoInterval)
            End If

            ' If the original-interval file already exists, the option is reset to 10 and the
            ' KeepUnsavedChanges registry value is set to 1. Otherwise the current interval is
            ' written there once so that AfterProject can restore it.
            If IO.File.Exists(tmpExamFileFullNameReg1) Then
                keepExists = True
                opts.SaveInterval = 10
                clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "KeepUnsavedChanges", 1, Microsoft.Win32.RegistryValueKind.DWord)
            Else
                Using sw As New IO.StreamWriter(tmpExamFileFullNameReg1, False, System.Text.Encoding.GetEncoding("shift_jis"))
                    sw.Write(opts.SaveInterval)
                    sw.Close()
                End Using
            End If

            ' A saved answer from an earlier AfterProject takes precedence, and its text is
            ' assigned to the option by implicit conversion. Without it the option ends up at 10
            ' on every path, so an untouched setting never passes Mark's test for 5.
            If IO.File.Exists(tmpExamFileFullNameReg) Then
                Using sr As New IO.StreamReader(tmpExamFileFullNameReg, System.Text.Encoding.GetEncoding("shift_jis"))
                    Dim s As String = sr.ReadToEnd()
                    sr.Close()
                    opts.SaveInterval = s
                End Using
            Else
                If Not keepExists OrElse My.Forms.fomExam.IsReset Then
                    opts.SaveInterval = 10
                End If
            End If

            ' The bibliography style is forced to APA only when isTask is False.
            If Not isTask Then
                With _Word.App.ActiveDocument.Bibliography
                    Dim ss As String = .BibliographyStyle
                    .BibliographyStyle = "APA"
                End With
            End If
        Catch ex As Exception
        End Try

    End Sub

    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()

            ' The answer file is kept only in a review mode other than project review, for a
            ' question other than 20; in every other case it is deleted so the next start begins
            ' fresh.
            If Not Me._IsReview OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 20 Then
                If IO.File.Exists(IO.Path.Combine(strHistoryFolderPath, filenameReg)) Then
                    IO.File.Delete(IO.Path.Combine(strHistoryFolderPath, filenameReg))
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub AfterProject(isTask As Boolean)
        Try
            clsWordQuest.ClearFindOption(_Word.App)
            Dim frm As fomExam = My.Forms.fomExam
            Dim opts As Word.Options = _Word.App.Options

            Dim resDir As String = IO.Path.Combine(GetFolderPath(SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
            ' The answer is written before the original value is restored below; reversing the
            ' order would save the restored value instead of the answer.
            If Not frm.ExamEnd Then
                If Not IsNothing(opts.SaveInterval) Then
                    Using sw As New IO.StreamWriter(IO.Path.Combine(strHistoryFolderPath, filenameReg), False, System.Text.Encoding.GetEncoding("shift_jis"))
                        sw.Write(opts.SaveInterval)
                        sw.Close()
                    End Using
                End If
            End If
            If Not frm.ExamEnd Then
                tmpExamFileFullNameReg1 = IO.Path.Combine(strHistoryFolderPath, motoInterval)
            Else
                tmpExamFileFullNameReg1 = IO.Path.Combine(path, motoInterval)
            End If
            ' Restores the interval recorded by BeforeProject, again converting the file's text to
            ' the option.
            If IO.File.Exists(tmpExamFileFullNameReg1) Then
                Using sr As New IO.StreamReader(tmpExamFileFullNameReg1, System.Text.Encoding.GetEncoding("shift_jis"))
                    Dim s As String = sr.ReadToEnd()
                    sr.Close()
                    opts.SaveInterval = s
                End Using
            End If
            ' After the exam, the copies under the desktop Result folder are removed; these are
            ' separate from the study-folder files read above.
            If frm.ExamEnd Then
                Dim tmpExamFileFullNameReg As String = IO.Path.Combine(resDir, filenameReg)
                Dim tmpExamFileFullNameReg1 = IO.Path.Combine(resDir, motoInterval)
                If IO.File.Exists(tmpExamFileFullNameReg) Then
                    IO.File.Delete(tmpExamFileFullNameReg)
                End If
                If IO.File.Exists(tmpExamFileFullNameReg1) Then
                    IO.File.Delete(tmpExamFileFullNameReg1)
                End If
            End If
            _App.CloseOffice(False)

            MyBase.AfterProject(isTask)
        Catch ex As Exception
        End Try
    End Sub
    Protected Overrides Function Mark() As Boolean
        Dim ret As New clsResult()
        logger.Info("QE01")
        Try
            Dim d As Word.Document = _Word.App.ActiveDocument
            Dim opts As Word.Options = _Word.App.Options

            ' Passes only when the interval is exactly 5.
            ret.AddResult(opts.SaveInterval = 5)

            d.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            ret.AddResult(False)
        End Try
        logger.Info("QE02")
        Return ret.IsRight
    End Function

End Class
