' Manages Word's AutoSave interval and the KeepUnsavedChanges registry value around a task whose
' grading checks that interval. Two shift_jis files each hold the interval on line one and the
' registry value on line two. One keeps the user's original values and is written only if it does
' not yet exist; the other records the candidate's values when leaving the task. BeforeProject
' captures the originals, then applies the candidate's record or a starting interval of 10.
' AfterProject saves the candidate's record and puts the originals back, and AfterClose deletes
' only the candidate's record.
Imports System.IO
Public Class Q1_21
    Inherits Q1_Pj8Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ121")

    Private strHistoryFolderPath As String = Path.Combine(clsMos.GetHistoyFolderPath, "backup")
    Private studyPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    ''' <summary>
    ''' Candidate's interval and registry value, written by AfterProject during the exam.
    ''' </summary>
    Private filenameReg As String = "regiq1-8-1_SaveInterval.txt"
    ''' <summary>
    ''' User's original interval and registry value, created once on first entry.
    ''' </summary>
    Private motoInterval As String = "user_regiq1-8-1moto_SaveInterval.txt"
    ''' <summary>
    ''' Both paths are chosen from ExamEnd: the history backup folder during the exam, the study
    ''' folder after it.
    ''' </summary>
    Private tmpExamFileFullNameReg As String = ""
    Private tmpExamFileFullNameReg1 As String = ""

    Public Overrides Sub BeforeProject(ByVal isTask As Boolean)
        ' All steps share one Try with an empty Catch, so any failure silently skips the rest,
        ' including the bibliography style set at the end.
        Try
            ClearFindOption(_Word.App)

            Dim setting As Microsoft.Office.Interop.Word.Options = _Word.App.Options
            Dim exam As fomExam = fomExam
            Dim autoSave As Boolean = False
            ' Read before this method changes the registry, so on first entry it is the value
            ' saved as original.
            Dim keepUnsavedChanges = CType(clsCommon.GetRegValue(clsMos.OfficeOptionsKey, "KeepUnsavedChanges"), Integer)

            If (exam.ExamEnd = False) Then
                If Not Directory.Exists(strHistoryFolderPath) Then
                    Directory.CreateDirectory(strHistoryFolderPath)
                End If
            End If
            If (exam.ExamEnd = False) Then
                tmpExamFileFullNameReg = Path.Combine(strHistoryFolderPath, filenameReg)
                tmpExamFileFullNameReg1 = Path.Combine(strHistoryFolderPath, motoInterval)
            Else
                tmpExamFileFullNameReg = Path.Combine(studyPath, filenameReg)
                tmpExamFileFullNameReg1 = Path.Combine(studyPath, motoInterval)
            End If
            ' An existing originals file means the task was entered before, so an interval of 10
            ' and KeepUnsavedChanges 1 are applied and the file is left alone. Otherwise the
            ' current values are saved as the originals.
            If File.Exists(tmpExamFileFullNameReg1) Then
                autoSave = True
                setting.SaveInterval = 10
                clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "KeepUnsavedChanges", 1, Microsoft.Win32.RegistryValueKind.DWord)
            Else
                Using sr As New StreamWriter(tmpExamFileFullNameReg1, False, System.Text.Encoding.GetEncoding("shift_jis"))
                    sr.WriteLine(setting.SaveInterval)
                    sr.WriteLine(keepUnsavedChanges)
                    sr.Close()
                End Using
            End If
            ' A saved record overrides the values above. Line one sets the interval; line two
            ' equal to 1 sets the registry value to 1, and anything else sets 0. Example: "0" then
            ' "1" gives interval 0 and value 1.
            If System.IO.File.Exists(tmpExamFileFullNameReg) Then
                Using sr As New StreamReader(tmpExamFileFullNameReg, System.Text.Encoding.GetEncoding("shift_jis"))
                    Dim saveInterval As String = sr.ReadLine()
                    If CType(sr.ReadLine(), Integer) = 1 Then
                        clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "KeepUnsavedChanges", 1, Microsoft.Win32.RegistryValueKind.DWord)
                    Else
                        clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "KeepUnsavedChanges", 0, Microsoft.Win32.RegistryValueKind.DWord)
                    End If
                    sr.Close()
                    setting.SaveInterval = CType(saveInterval, Integer)
                End Using

            ElseIf autoSave = False OrElse fomExam.IsReset = True Then
                ' Without a record the interval always ends at 10, because the branch above
                ' already set 10 whenever autoSave is True.
                setting.SaveInterval = 10
            End If

            Dim bibliographyStyle As String = _Word.App.ActiveDocument.Bibliography.BibliographyStyle

            ' Sets the bibliography style of the active document.
            _Word.App.ActiveDocument.Bibliography.BibliographyStyle = "APA"

        Catch ex As Exception
        End Try

    End Sub

    Public Overrides Sub AfterClose()
        ' Only the candidate's record is deleted; the originals file stays for later restores.
        If System.IO.File.Exists(Path.Combine(strHistoryFolderPath, filenameReg)) Then
            System.IO.File.Delete(Path.Combine(strHistoryFolderPath, filenameReg))
        End If
    End Sub

    Public Overrides Sub AfterProject(ByVal isTask As Boolean)
        ClearFindOption(_Word.App)

        Dim setting As Microsoft.Office.Interop.Word.Options = _Word.App.Options
        Dim exam As fomExam = fomExam
        Dim resultFolderPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
        Dim keepUnsavedChanges = CType(clsCommon.GetRegValue(clsMos.OfficeOptionsKey, "KeepUnsavedChanges"), Integer)

        If (exam.ExamEnd = False) Then
            If IsNothing(setting.SaveInterval) = False Then
                ' Written before the originals are restored below, so it captures the candidate's
                ' interval and registry value rather than the user's.
                Using sr As New StreamWriter(Path.Combine(strHistoryFolderPath, filenameReg), False, System.Text.Encoding.GetEncoding("shift_jis"))
                    sr.WriteLine(setting.SaveInterval)
                    sr.WriteLine(keepUnsavedChanges)
                    sr.Close()
                End Using
            End If
        End If

        If (exam.ExamEnd = False) Then
            tmpExamFileFullNameReg1 = Path.Combine(strHistoryFolderPath, motoInterval)
        Else
            tmpExamFileFullNameReg1 = Path.Combine(studyPath, motoInterval)
        End If
        ' Whenever the originals file exists, during the exam or after it, the user's interval and
        ' registry value are put back.
        If File.Exists(tmpExamFileFullNameReg1) Then
            Using sr As New StreamReader(tmpExamFileFullNameReg1, System.Text.Encoding.GetEncoding("shift_jis"))
                Dim saveInterval As String = sr.ReadLine()
                If CType(sr.ReadLine(), Integer) = 1 Then
                    clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "KeepUnsavedChanges", 1, Microsoft.Win32.RegistryValueKind.DWord)
                Else
                    clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "KeepUnsavedChanges", 0, Microsoft.Win32.RegistryValueKind.DWord)
                End If
                sr.Close()
                setting.SaveInterval = CType(saveInterval, Integer)
            End Using
        End If

        ' After the exam, both files are removed from the Result folder.
        If exam.ExamEnd Then
            Dim fileSIPath As String = System.IO.Path.Combine(resultFolderPath, filenameReg)
            Dim originFileSIPath As String = Path.Combine(resultFolderPath, motoInterval)

            If File.Exists(fileSIPath) Then
                File.Delete(fileSIPath)
            End If
            If File.Exists(originFileSIPath) Then
                File.Delete(originFileSIPath)
            End If
        End If

        If Not isTask AndAlso exam.ExamEnd Then

            Dim fileSIPath As String = System.IO.Path.Combine(resultFolderPath, filenameReg)
            Dim originFileSIPath As String = Path.Combine(resultFolderPath, motoInterval)

            If File.Exists(fileSIPath) Then
                File.Delete(fileSIPath)
            End If
            If File.Exists(originFileSIPath) Then
                File.Delete(originFileSIPath)
            End If

        End If

    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim pResult As clsResult = New clsResult()
        logger.Info("QE01")

        Try
            Dim doc As Microsoft.Office.Interop.Word.Document = _Word.App.ActiveDocument
            ' Records whether the AutoSave interval is 0, then clears undo. Any exception adds
            ' False instead.
            Dim setting As Microsoft.Office.Interop.Word.Options = _Word.App.Options

            ' Check UI

            pResult.AddResult(setting.SaveInterval = 0)

            doc.UndoClear()

        Catch ex As Exception
            logger.Warn("QE03")
            pResult.AddResult(False)
        End Try

        logger.Info("QE02")

        Return pResult.IsRight

    End Function

End Class
