' Prepares the VBAWarnings registry value under clsMos.OfficeSecurityKey and otherwise passes each
' lifecycle step to clsWordQuest. BeforeOpen acts in a live exam, in project review, or when
' reviewing quest 16. It saves the current value once into user_regiq3-6-1.txt and, when
' regiq3-6-1.txt exists, writes that file's contents back as a DWORD. Both files sit in a 3-16
' folder under the history backup during the exam, and under the desktop study folder once
' fomExam.ExamEnd is set. Each override swallows exceptions from its own Try block, so a failure
' silently ends only the rest of that step.
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Class Q3_Pj6Base.
''' </summary>
''' <remarks></remarks>
Public Class Q3_Pj6Base
    Inherits clsWordQuest

    ''' <summary>
    ''' Befores the open.
    ''' processing step before start MOS exam
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)
            ' Desktop study folder; its 3-16 subfolder replaces the backup folder once the exam
            ' has ended.
            Dim DesktopPath As String =
          Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                       _StudyDocumentsFolderName,
                       _StudyFolderName)

            Dim strHistoryFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

            ' Reviewing any quest other than 16 in single-quest mode leaves the registry
            ' untouched.
            If (Not _IsReview) OrElse
               fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse
               _ExamQuest.QuestNo = 16 Then
                Dim user_fname As String = "user_regiq3-6-1.txt"
                Dim fname As String = "regiq3-6-1.txt"
                Dim pathBackup As String = Path.Combine(strHistoryFolderPath, "3-16")
                Dim pathStudy As String = Path.Combine(DesktopPath, "3-16")

                Dim pathCheckBackup As String = ""
                Dim pathCheckBackupUser As String = ""
                Dim isExist As Boolean = False
                ' pathCheckBackup always holds the user_ file, which receives the saved value.
                ' pathCheckBackupUser holds regiq3-6-1.txt, whose contents are written back.
                If Not fomExam.ExamEnd Then
                    pathCheckBackup = Path.Combine(pathBackup, user_fname)
                    pathCheckBackupUser = Path.Combine(pathBackup, fname)
                Else
                    ' Reassigned so the directory creation below targets the study folder the two
                    ' paths now point into.
                    pathBackup = pathStudy
                    pathCheckBackup = Path.Combine(pathStudy, user_fname)
                    pathCheckBackupUser = Path.Combine(pathStudy, fname)
                End If

                ' The value is captured only once. A later open finds the file and keeps the first
                ' value: a VBAWarnings of 1 at the first open stays saved as the text 1.
                If Not File.Exists(pathCheckBackup) Then
                    Dim vba = clsCommon.GetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings")
                    ' With no VBAWarnings value, nothing is saved and isExist stays False.
                    If Not IsNothing(vba) Then
                        If Not Directory.Exists(pathBackup) Then
                            Directory.CreateDirectory(pathBackup)
                        End If

                        'Write file
                        Using writer As New StreamWriter(pathCheckBackup, False, Encoding.GetEncoding("shift_jis"))
                            ' CLng throws on a value that is not numeric; the Catch then ends
                            ' BeforeOpen before any registry write.
                            writer.Write(CLng(vba))
                            writer.Close()
                        End Using
                    End If
                Else
                    isExist = True
                End If

                ' The contents of regiq3-6-1.txt, when present, take precedence over the fallback
                ' in the Else branch.
                If File.Exists(pathCheckBackupUser) Then
                    Dim contentText As String = ""
                    If Not Directory.Exists(pathBackup) Then
                        Directory.CreateDirectory(pathBackup)
                    End If

                    Using reader As New StreamReader(pathCheckBackupUser, Encoding.GetEncoding("shift_jis"))
                        contentText = reader.ReadToEnd()
                        reader.Close()
                    End Using

                    ' An empty file is written as 2; otherwise the text itself is passed with
                    ' DWord kind.
                    If String.IsNullOrEmpty(contentText) Then
                        clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", 2, RegistryValueKind.DWord)
                    Else
                        clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", contentText, RegistryValueKind.DWord)
                    End If
                Else
                    ' Without regiq3-6-1.txt, 2 is written only when the user_ file did not
                    ' already exist, that is, on the first open. Later opens keep the current
                    ' registry value.
                    If Not isExist Then
                        clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", 2, RegistryValueKind.DWord)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Befores the project.
    ''' processing before start project
    ''' </summary>
    Public Overrides Sub BeforeProject(ByVal isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Befores the close. Need use ShowResult method show mark
    ''' processing before close MOS exam
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try

            MyBase.BeforeClose()

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Afters the project.
    ''' processing after end project
    ''' </summary>
    Public Overrides Sub AfterProject(ByVal isTask As Boolean)

        ' Called outside the Try, so an exception from CloseOffice reaches the caller and
        ' MyBase.AfterProject is skipped.
        _App.CloseOffice(False)

        Try
            MyBase.AfterProject(isTask)

        Catch ex As Exception

        End Try
    End Sub
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()

        Catch ex As Exception

        End Try
    End Sub
End Class
