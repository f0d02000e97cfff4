' Base class for this project's questions. Before a question opens, it restores files that earlier
' questions left behind: the theme colour file 会報誌配色.xml for question 5, Normal.dotm for question
' 7, and divinglist.xlsx with the 4-09_files folder for question 9. Each restore runs outside
' review, in project review mode, or when that question itself is reviewed. Sources come from the
' history backup folder while the exam is running and from the study folder once it has ended.
' Everything sits in one Try, so an error skips the remaining restores without stopping the open.
Imports System.IO
Imports MOS365.clsCommon
Imports MOS365.clsMos
Imports MOS365.clsXml
Imports MOS365.clsWord
Imports MOS365.clsMosBase
Imports Word = Microsoft.Office.Interop.Word

Public Class Q4_Pj2Base
    Inherits clsWordQuest

    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)
            Dim studyPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)   ' デスクトップ\ドキュメント
            Dim resultFilePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, "Result")
            Dim backUpTemplatesFolder As String = Path.Combine(GetHistoyFolderPath(), "backup")
            Dim resFilesPath As String = GetResourcesFolderPath(4)

            ' This is the same path as backUpTemplatesFolder.
            Dim strHistoryFolderPath As String = Path.Combine(GetHistoyFolderPath(), "backup")
            Dim exam = fomExam
            ' The backup folder is created only while the exam runs, since only then are files
            ' read from it.
            If Not exam.ExamEnd Then
                If Not Directory.Exists(backUpTemplatesFolder) Then
                    Directory.CreateDirectory(backUpTemplatesFolder)
                End If
            End If

            Dim fname1 As String = "会報誌配色.xml"
            ' The target is Word's theme colours folder, chosen by IsStoreOffice.
            Dim destFileName = Path.Combine(GetDocumentThemesThemeColorsPath(IsStoreOffice), fname1)

            Dim file1 As String = ""
            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 5 Then
                If Not exam.ExamEnd Then
                    file1 = Path.Combine(strHistoryFolderPath, fname1)
                Else
                    file1 = Path.Combine(studyPath, fname1)
                End If
                If File.Exists(file1) Then
                    CopyFile(file1, destFileName)
                End If
            End If


            ' Folder 4-07 holds a saved Normal.dotm and 4-07_Answer holds the answer copy. If both
            ' exist, 4-07 is copied over Normal.dotm and 4-07_Answer then overwrites it. If the
            ' answer copy is absent, the current Normal.dotm is saved into 4-07 and stays in use.
            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 7 Then
                Dim normalFilePath = GetTemplatesNormalFilePath(IsStoreOffice)
                Dim strSourceFolder1 As String = ""
                Dim strSourceFolder2 As String = ""
                If Not exam.ExamEnd Then
                    strSourceFolder2 = Path.Combine(strHistoryFolderPath, "4-07")
                    strSourceFolder1 = Path.Combine(strHistoryFolderPath, "4-07_Answer")
                Else
                    strSourceFolder2 = Path.Combine(studyPath, "4-07")
                    strSourceFolder1 = Path.Combine(studyPath, "4-07_Answer")
                End If
                ' Both folders are created even at exam end, so the existence checks below work on
                ' real folders.
                If Not Directory.Exists(strSourceFolder2) Then
                    Directory.CreateDirectory(strSourceFolder2)
                End If
                If Not Directory.Exists(strSourceFolder1) Then
                    Directory.CreateDirectory(strSourceFolder1)
                End If
                ' Normal.dotmがある場合
                If File.Exists(Path.Combine(strSourceFolder2, "Normal.dotm")) AndAlso File.Exists(Path.Combine(strSourceFolder1, "Normal.dotm")) Then
                    'ファイルの上書き
                    CopyFile(Path.Combine(strSourceFolder2, "Normal.dotm"), normalFilePath)

                ElseIf Not File.Exists(Path.Combine(strSourceFolder1, "Normal.dotm")) AndAlso File.Exists(normalFilePath) Then
                    CopyFile(normalFilePath, Path.Combine(strSourceFolder2, "Normal.dotm"))
                End If

                ' Copied last, the answer file wins whenever it exists.
                If File.Exists(Path.Combine(strSourceFolder1, "Normal.dotm")) Then
                    CopyFile(Path.Combine(strSourceFolder1, "Normal.dotm"), normalFilePath)
                End If

            End If

            ' workbookPath and workbookDesk are the same path, so a copy happens only when the
            ' study folder has no workbook. In that case, with the backup present the backup copy
            ' is used, and without it the resource copy is used.
            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 9 Then
                Dim throughFolder As String = ""
                Dim throughFiles As String = ""
                Dim workbookName As String = "divinglist.xlsx"
                Dim workbookPath As String = Path.Combine(studyPath, workbookName)
                Dim workbookRes As String = Path.Combine(resFilesPath, workbookName)
                Dim workbookDesk As String = Path.Combine(studyPath, workbookName)
                Dim workbookBackUp As String = Path.Combine(strHistoryFolderPath, workbookName)
                If File.Exists(workbookBackUp) Then
                    If File.Exists(workbookDesk) Then
                        If Not File.Exists(workbookPath) Then
                            CopyFile(workbookRes, workbookPath)
                        End If
                    Else
                        If Not File.Exists(workbookPath) Then
                            CopyFile(workbookBackUp, workbookPath)
                        End If
                    End If
                Else
                    If File.Exists(workbookDesk) Then
                        If Not File.Exists(workbookPath) Then
                            CopyFile(workbookBackUp, workbookPath)
                        End If
                    Else
                        If Not File.Exists(workbookPath) Then
                            CopyFile(workbookRes, workbookPath)
                        End If
                    End If
                End If

                ' throughFiles is set only at exam end outside review. Otherwise it stays empty,
                ' Directory.Exists("") returns False, and the Result restore is skipped.
                If Not exam.ExamEnd Then
                    throughFolder = Path.Combine(strHistoryFolderPath, "4-09_files")
                Else
                    If Not _IsReview Then
                        throughFolder = Path.Combine(studyPath, "4-09_files")
                        throughFiles = Path.Combine(resultFilePath, "4-09_files")
                    Else
                        throughFolder = Path.Combine(studyPath, "4-09_files")
                    End If
                End If
                If Directory.Exists(throughFolder) Then
                    ' Top-level files go straight into the study folder and overwrite same-named
                    ' ones there.
                    Dim files = Directory.GetFiles(throughFolder)
                    For Each f In files
                        CopyFile(f, Path.Combine(studyPath, Path.GetFileName(f)))
                    Next
                    Dim throughFolders = Directory.GetDirectories(throughFolder)
                    For Each fd In throughFolders
                        Try
                            ' Each subfolder is restored as a same-named subfolder of the
                            ' study folder, overwriting. An error is caught per subfolder so
                            ' the others still copy.
                            My.Computer.FileSystem.CopyDirectory(fd, Path.Combine(studyPath, Path.GetFileName(fd)), True)
                        Catch ex As Exception
                        End Try
                    Next
                End If
                ' Mirrors the study-folder restore, copying the saved Result files and subfolders
                ' back into the Result folder.
                If Directory.Exists(throughFiles) Then
                    Dim files = Directory.GetFiles(throughFiles)
                    For Each f In files
                        CopyFile(f, Path.Combine(resultFilePath, Path.GetFileName(f)))
                    Next
                    Dim throughFolders = Directory.GetDirectories(throughFiles)
                    For Each fd In throughFolders
                        Try
                            ' An error is caught for each subfolder so the remaining subfolders
                            ' still copy.
                            My.Computer.FileSystem.CopyDirectory(fd, Path.Combine(resultFilePath, Path.GetFileName(fd)), True)
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)
        Catch ex As Exception
        End Try
    End Sub
    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()
        Catch ex As Exception
        End Try
    End Sub
    Public Overrides Sub AfterProject(isTask As Boolean)
        ' Office is closed outside the Try, before the base AfterProject runs.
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
