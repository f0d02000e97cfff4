' Saves and restores the mail-merge data source attached to the candidate's active Word document,
' so that the attachment survives leaving and re-entering the task. During the exam, AfterProject
' writes the data source path and its query to a two-line record file. It then copies the attached
' database from the study folder into a recovery folder and deletes the study-folder copy.
' BeforeProject reads the record back and reattaches the data source, redirecting the study-folder
' database to the Result folder once the exam has ended. After the exam, AfterProject copies the
' task document into the Result folder and clears that folder's task subfolders, and AfterClose
' deletes the database, the record and the recovery folder.
Imports System.IO
Imports Microsoft.Office.Interop.Word

Public Class Q1_19
    Inherits Q1_Pj6Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ119")
    ''' <summary>
    ''' Study folder on the desktop; the database this class moves is expected directly inside it.
    ''' </summary>
    Private studyPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    ''' <summary>
    ''' Base folder for this task's record subfolder "1-19" and recovery subfolder "1-19_files".
    ''' </summary>
    Private strHistoryFolderPath As String = Path.Combine(clsMos.GetHistoyFolderPath, "backup")
    Private resultFolderPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
    ''' <summary>
    ''' Two-line record: the data source's full path, then its query string, both shift_jis encoded.
    ''' </summary>
    Private dataSourceName As String = "record1-6-1.txt"

    Public Overrides Sub BeforeProject(ByVal isTask As Boolean)

        MyBase.BeforeProject(isTask)

        Dim exam As fomExam = fomExam
        ' During the exam the record is read from the history backup; after the exam it is read
        ' from a "1-19" subfolder of the study folder.
        Dim tmpHistoryFolderPath As String = Path.Combine(clsMos.GetHistoyFolderPath(), "backup", "1-19")
        Dim tmpRecordPath As String = ""

        If exam.ExamEnd = False Then
            tmpRecordPath = Path.Combine(tmpHistoryFolderPath, dataSourceName)
        Else
            tmpRecordPath = Path.Combine(studyPath, "1-19", dataSourceName)
        End If

        If IO.File.Exists(tmpRecordPath) Then
            Dim access As String = ""

            Dim queryDefName As String = ""
            ' ReadLine returns Nothing for a missing line, so a record with fewer than two lines
            ' leaves the query empty and no data source is opened below.
            Using sr As New StreamReader(tmpRecordPath, System.Text.Encoding.GetEncoding("shift_jis"))
                access = sr.ReadLine()
                queryDefName = sr.ReadLine()
                sr.Close()
            End Using

            'after the exam, open the db file in the result folder
            ' Only the exact study-folder .mdb path is redirected to the Result folder, before its
            ' existence is checked. Any other path is opened as stored.
            If exam.ExamEnd = True AndAlso _IsReview = False AndAlso access = System.IO.Path.Combine(studyPath, "同窓会名簿.mdb") Then
                access = access.Replace(studyPath, resultFolderPath)
            End If
            If String.IsNullOrEmpty(access) = False Then
                If IO.File.Exists(access) Then
                    If String.IsNullOrEmpty(queryDefName) = False Then

                        ' Reattaching needs a non-empty path that exists on disk and a non-empty
                        ' query. The query goes in the thirteenth positional argument, Word's SQL
                        ' statement parameter, and the document is then saved through the app
                        ' wrapper.
                        Dim mm As MailMerge = _Word.App.ActiveDocument.MailMerge

                        'open db file
                        mm.OpenDataSource(access, , , , , , , , , , , , queryDefName)

                        _App.SaveFile()

                    End If
                End If
            End If
        End If

    End Sub

    Public Overrides Sub AfterClose()

        Dim exam As fomExam = fomExam

        Dim filename As String = System.IO.Path.Combine(strHistoryFolderPath, "1-19", dataSourceName)
        Dim tmpRecoveryFolderPath As String = Path.Combine(strHistoryFolderPath, "1-19_files")

        Dim dbmdbPath As String = System.IO.Path.Combine(studyPath, "同窓会名簿.mdb")

        If System.IO.File.Exists(dbmdbPath) Then
            clsCommon.DeleteFile(dbmdbPath, 0)
        End If

        If System.IO.File.Exists(filename) Then
            System.IO.File.Delete(filename)
        End If

        ' Errors while deleting the recovery folder are swallowed; the database and record
        ' deletions above have already run.
        If System.IO.Directory.Exists(tmpRecoveryFolderPath) Then
            Try
                System.IO.Directory.Delete(tmpRecoveryFolderPath, True)
            Catch ex As Exception
            End Try
        End If

    End Sub

    Public Overrides Sub AfterProject(ByVal isTask As Boolean)

        Dim exam As fomExam = fomExam

        Dim backupFolderPath As String = Path.Combine(strHistoryFolderPath, "1-19")
        Dim tmpRecoveryFolderPath As String = Path.Combine(strHistoryFolderPath, "1-19_files")

        Dim dataSourceFilePath As String = Path.Combine(backupFolderPath, dataSourceName)

        Dim doc As Microsoft.Office.Interop.Word.Document = _Word.App.ActiveDocument

        Dim docFullName As String = doc.FullName
        Dim mm As MailMerge = doc.MailMerge
        ' Name is the full path of the attached source, or empty when none is attached. It and the
        ' query are read here because CloseOffice below ends access to the document.
        Dim dbName As String = mm.DataSource.Name
        Dim dbQuery As String = ""

        If exam.ExamEnd = False Then
            If String.IsNullOrEmpty(dbName) = False Then
                dbQuery = mm.DataSource.QueryString
            End If

            If Directory.Exists(backupFolderPath) = False Then
                Directory.CreateDirectory(backupFolderPath)
            End If

            ' The record is overwritten on every exit during the exam. With no data source both
            ' lines are empty, which BeforeProject treats as nothing to reattach.
            Using sw As New StreamWriter(dataSourceFilePath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                sw.WriteLine(dbName)
                sw.WriteLine(dbQuery)
                sw.Close()
            End Using
        End If

        _App.CloseOffice(False)

        If exam.ExamEnd = False Then
            If Directory.Exists(tmpRecoveryFolderPath) Then
                Directory.Delete(tmpRecoveryFolderPath, True)
            End If
            Directory.CreateDirectory(tmpRecoveryFolderPath)

            ' A file matches only if its path equals dbName and dbName is the study-folder
            ' database, so at most that one file moves. Every copy finishes before the second loop
            ' deletes. Example: a source at the study-folder database is copied to 1-19_files,
            ' then deleted; a source elsewhere moves nothing.
            For Each fFullPath In Directory.GetFiles(studyPath)
                If fFullPath = dbName AndAlso dbName = (System.IO.Path.Combine(studyPath, "同窓会名簿.mdb")) Then
                    clsCommon.CopyFile(fFullPath, Path.Combine(tmpRecoveryFolderPath, Path.GetFileName(fFullPath)))
                End If
            Next

            For Each fFullPath In Directory.GetFiles(studyPath)
                If fFullPath = dbName AndAlso dbName = (System.IO.Path.Combine(studyPath, "同窓会名簿.mdb")) Then
                    File.Delete(fFullPath)
                End If
            Next

        Else
            If _IsReview = False Then

                Dim tmpResultPath As String = Path.Combine(resultFolderPath, "1-19")
                Dim tmpResultFolderPath As String = Path.Combine(resultFolderPath, "1-19_files")

                ' docx path
                Dim docxName As String = ""
                If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                    docxName = "mogi1-project6.docx"
                Else
                    docxName = "mogi1-19.docx"
                End If

                'prepare file for re-open with current exam
                If dbName = (System.IO.Path.Combine(resultFolderPath, "同窓会名簿.mdb")) Then
                    ' Reached only when BeforeProject redirected the source to the Result folder.
                    ' The task document is copied next to it, for a random question with
                    ' ProjectIndex 3 as "3_mogi1-project6.docx".
                    If (_ExamQuest.IsRandom = False) Then
                        clsCommon.CopyFile(Path.Combine(studyPath, docxName), Path.Combine(resultFolderPath, docxName))
                    Else
                        Dim projectResultPath As String = Path.Combine(resultFolderPath, _ExamQuest.ProjectIndex & "_" & docxName)
                        clsCommon.CopyFile(Path.Combine(studyPath, docxName), projectResultPath)
                    End If
                End If

                'delete result folder
                If Directory.Exists(tmpResultPath) Then
                    ' Subfolders are removed one at a time, and a failure on one does not stop the
                    ' others.
                    For Each rfolder As String In System.IO.Directory.GetDirectories(tmpResultPath)
                        Try
                            System.IO.Directory.Delete(rfolder, True)
                        Catch ex As Exception
                        End Try
                    Next
                    ' The final recursive delete is not wrapped in Try, so a failure here
                    ' propagates to the caller.
                    Directory.Delete(tmpResultPath, True)
                End If

                'delete result folder
                If Directory.Exists(tmpResultFolderPath) Then
                    For Each rfolder As String In System.IO.Directory.GetDirectories(tmpResultFolderPath)
                        Try
                            System.IO.Directory.Delete(rfolder, True)
                        Catch ex As Exception
                        End Try
                    Next
                    Directory.Delete(tmpResultFolderPath, True)
                End If

            End If
        End If

    End Sub

End Class
