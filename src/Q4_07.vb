' Manages the Word Normal.dotm template around this task. When AfterProject runs for a task during
' the exam, it closes Office and backs up the current template into the history 4-07_Answer
' folder. It then restores the copy kept in the history 4-07 folder. After the exam ends, it
' restores from the study folder and removes the 4-07 history and result folders. AfterClose
' closes Office, discards the answer backup and restores the template from history 4-07.
Imports System.IO
Imports log4net
Imports Microsoft.Office.Interop.Word


Public Class Q4_07


    Inherits Q4_Pj2Base


    Dim logger As ILog = LogManager.GetLogger("LQ407")

    Public Overrides Sub AfterProject(ByVal isTask As Boolean)

        Dim exam As fomExam = My.Forms.fomExam

        If isTask Then
            Dim path As String = IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim resultFolderPath As String = IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
            Dim normalFilePath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)

            Dim strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            Dim strHistoryFolderPath1 As String = IO.Path.Combine(strHistoryFolderPath, "4-07")
            Dim strHistoryFolderPath2 As String = IO.Path.Combine(strHistoryFolderPath, "4-07_Answer")
            Dim resultFolderPath1 As String = IO.Path.Combine(resultFolderPath, "4-07")
            Dim resultFolderPath2 As String = IO.Path.Combine(resultFolderPath, "4-07_Answer")

            Dim tempNormalFilePath As String = ""
            Dim tempNormalFilePath2 As String = ""

            ' Office is closed before any of the template files below are copied or replaced.
            Call _App.CloseOffice(False)

            ' The restore source depends on exam state: the history backup folder during the exam,
            ' the study folder's 4-07 subfolder once it has ended.
            If exam.ExamEnd = False Then
                tempNormalFilePath = IO.Path.Combine(strHistoryFolderPath1, "Normal.dotm")
                tempNormalFilePath2 = IO.Path.Combine(strHistoryFolderPath, "4-07_Answer", "Normal.dotm")
            Else
                tempNormalFilePath = IO.Path.Combine(path, "4-07\Normal.dotm")
                tempNormalFilePath2 = IO.Path.Combine(path, "4-07_Answer\Normal.dotm")
            End If

            If exam.ExamEnd = False Then
                ' The user's current template is saved to 4-07_Answer before the restore below
                ' overwrites it; reversing these steps would lose it. CreateDirectory does nothing
                ' if the folder already exists.
                If IO.File.Exists(normalFilePath) Then
                    If IO.File.Exists(tempNormalFilePath2) = False Then
                        IO.Directory.CreateDirectory(IO.Path.Combine(strHistoryFolderPath, "4-07_Answer"))
                    End If
                    Call clsCommon.CopyFile(normalFilePath, IO.Path.Combine(strHistoryFolderPath, "4-07_Answer", "Normal.dotm"))
                End If
            End If

            ' If no saved template exists at the chosen source, the current template is left as it
            ' is.
            If IO.File.Exists(tempNormalFilePath) Then
                Call clsCommon.CopyFile(tempNormalFilePath, normalFilePath)
            End If

            ' Cleanup happens only after the exam ends, so during the exam the history backups
            ' stay in place.
            If exam.ExamEnd Then
                If IO.Directory.Exists(strHistoryFolderPath1) Then IO.Directory.Delete(strHistoryFolderPath1, True)
                If IO.Directory.Exists(strHistoryFolderPath2) Then IO.Directory.Delete(strHistoryFolderPath2, True)
                If IO.Directory.Exists(resultFolderPath1) Then IO.Directory.Delete(resultFolderPath1, True)
                If IO.Directory.Exists(resultFolderPath2) Then IO.Directory.Delete(resultFolderPath2, True)
            End If

        End If

    End Sub

    Public Overrides Sub AfterClose()

        Dim path As String = IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

        Dim strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim resourcesFolderPath As String = clsMosBase.GetResourcesFolderPath(4)

        Call _App.CloseOffice(False)

        Dim normalFilePath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        Dim strHistoryFolderPath2 As String = IO.Path.Combine(strHistoryFolderPath, "4-07_Answer")

        ' AfterClose runs regardless of task or exam state. The answer backup is removed before
        ' the template is restored from history 4-07, and that restore happens only if the copy
        ' exists.
        If IO.Directory.Exists(strHistoryFolderPath2) Then
            IO.Directory.Delete(strHistoryFolderPath2, True)
        End If

        If IO.File.Exists(IO.Path.Combine(strHistoryFolderPath, "4-07\Normal.dotm")) Then
            Call clsCommon.CopyFile(IO.Path.Combine(strHistoryFolderPath, "4-07\Normal.dotm"), normalFilePath)
        End If


    End Sub

End Class
