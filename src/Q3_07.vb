' Keeps the mail-merge data source of this Word question across sessions and cleans up its files.
' AfterProject records the attached source path and query into a two-line record file, closes
' Office, and moves the study-folder roster workbook into a backup folder. BeforeProject reads
' that record back, and only after the exam (outside review) reattaches the recorded source and
' saves; with no record it attaches the study roster with a whole-sheet query. After the exam,
' AfterProject copies the document into the Result folder instead. AfterClose deletes the roster,
' the record, the backup files and, in some review modes, the building-blocks template.
Imports log4net

Imports MOS365.clsMos

Imports Microsoft.Office.Interop.Word
Imports System.IO

Public Class Q3_07
    Inherits Q3_Pj3Base

    Private logger As ILog = LogManager.GetLogger("LQ307")
    Private path As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
    ''' <summary>
    ''' Backup root under the history folder; this question keeps its record in backup\3-07 and its
    ''' copied roster in backup\3-07_files.
    ''' </summary>
    Private strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    ''' <summary>
    ''' Result folder beside the study folder, used only once the exam has ended.
    ''' </summary>
    Private resultFolderPath As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, "Result")


    Public Overrides Sub BeforeProject(ByVal isTask As Boolean)

        MyBase.BeforeProject(isTask)

        Dim exam As fomExam = fomExam
        ' Same folder AfterProject writes the record into, so both sides agree on the record path.
        Dim strHistoyFolder As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup", "3-07")
        Dim historyFilePath As String = ""

        Dim doc As Document = _Word.App.ActiveDocument
        Dim mail As MailMerge = doc.MailMerge

        Dim recordfile As String = "record3-3-1.txt"
        ' During the exam the record comes from the history backup; after the exam it is looked
        ' for under the study folder's 3-07 subfolder.
        If exam.ExamEnd = False Then
            historyFilePath = IO.Path.Combine(strHistoyFolder, recordfile)
        Else
            historyFilePath = IO.Path.Combine(path, "3-07", recordfile)
        End If
        If IO.File.Exists(historyFilePath) Then
            Dim sorceDataFilePath As String = ""
            Dim sorceDataQuery As String = ""
            ' First line is the source's full path, second its query, both in shift_jis to match
            ' the writer in AfterProject; a missing second line leaves the query Nothing, so
            ' nothing is reattached.
            Using sr As New StreamReader(historyFilePath, System.Text.Encoding.GetEncoding("shift_jis"))
                sorceDataFilePath = sr.ReadLine()
                sorceDataQuery = sr.ReadLine()
                sr.Close()
            End Using
            ' After the exam, outside review, the study-folder roster is swapped for its
            ' Result-folder copy before its existence is checked; that is the path AfterProject and
            ' the grading compare against after the exam.
            If exam.ExamEnd = True AndAlso _IsReview = False AndAlso sorceDataFilePath = System.IO.Path.Combine(path, "森のみどり会名簿.xlsx") Then
                sorceDataFilePath = sorceDataFilePath.Replace(path, resultFolderPath)
            End If
            If String.IsNullOrEmpty(sorceDataFilePath) = False AndAlso System.IO.File.Exists(sorceDataFilePath) = True Then
                If String.IsNullOrEmpty(sorceDataQuery) = False Then
                    ' Only after the exam outside review is the recorded source reattached and the
                    ' document saved; otherwise the document keeps whatever source Word restored.
                    If exam.ExamEnd = True AndAlso _IsReview = False Then
                        mail.OpenDataSource(sorceDataFilePath, SQLStatement1:=sorceDataQuery)
                        doc.Save()
                    End If
                End If
            End If
        Else
            ' No record means the question starts fresh, so the study-folder roster is attached
            ' with every row of the sheet.
            mail.OpenDataSource(IO.Path.Combine(StudyCurrentFolderPath, "森のみどり会名簿.xlsx"), SqlStatement:="SELECT * FROM [名簿$]")
        End If
    End Sub

    Public Overrides Sub AfterProject(ByVal isTask As Boolean)

        Dim prjB As String = System.IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), "Building Blocks Midori.dotx")
        Dim prjHistoryB As String = System.IO.Path.Combine(strHistoryFolderPath, "Building Blocks Midori.dotx")
        Dim prjHistoryF As String = System.IO.Path.Combine(strHistoryFolderPath, "森のみどり会名簿.xlsx")
        Dim recordfile As String = "record3-3-1.txt"

        Dim mainForm As fomExam = fomExam
        Dim strHistoyFolderPath As String = System.IO.Path.Combine(strHistoryFolderPath, "3-07")
        Dim historyFilesFolder As String = System.IO.Path.Combine(strHistoryFolderPath, "3-07_files")
        Dim historyFilePath As String = System.IO.Path.Combine(strHistoyFolderPath, recordfile)

        Dim doc As Document = _Word.App.ActiveDocument

        Dim docPath As String
        Dim SourceFilePath As New System.Text.StringBuilder

        docPath = doc.FullName
        Dim mail As MailMerge = doc.MailMerge
        ' Name is the full path of the attached source; when it is empty the query stays empty and
        ' the record holds two blank lines.
        Dim strDataSourceName As String = mail.DataSource.Name
        Dim strDataSourceQuery = ""
        ' Read and written before CloseOffice below, since the MailMerge object is only reachable
        ' while Word is open.
        If mainForm.ExamEnd = False Then
            If String.IsNullOrEmpty(strDataSourceName) = False Then
                strDataSourceQuery = mail.DataSource.QueryString
            End If

            If Directory.Exists(strHistoyFolderPath) = False Then
                Directory.CreateDirectory(strHistoyFolderPath)
            End If
            ' Append is False, so each save replaces the previous record.
            Using sw As New StreamWriter(historyFilePath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                sw.WriteLine(strDataSourceName)
                sw.WriteLine(strDataSourceQuery)
                sw.Close()
            End Using
        End If

        ' Word is closed first so the roster workbook is no longer held open when it is copied and
        ' deleted.
        _App.CloseOffice(False)

        If mainForm.ExamEnd = False Then
            ' Recreated empty so the backup only ever holds the latest copy.
            If Directory.Exists(historyFilesFolder) Then
                Directory.Delete(historyFilesFolder, True)
            End If
            Directory.CreateDirectory(historyFilesFolder)

            ' The roster is copied only when the document's source is exactly the study-folder
            ' roster; any other source leaves the backup empty. The copy loop must finish before
            ' the delete loop below.
            For Each dataFile As String In System.IO.Directory.GetFiles(path)
                If dataFile = strDataSourceName AndAlso strDataSourceName = System.IO.Path.Combine(path, "森のみどり会名簿.xlsx") Then
                    clsCommon.CopyFile(dataFile, System.IO.Path.Combine(historyFilesFolder, IO.Path.GetFileName(dataFile)))
                End If
            Next
            For Each dataFile As String In System.IO.Directory.GetFiles(path)
                If dataFile = strDataSourceName AndAlso strDataSourceName = System.IO.Path.Combine(path, "森のみどり会名簿.xlsx") Then
                    clsCommon.DeleteFile(dataFile, 0)
                End If
            Next
        Else
            If _IsReview = False Then
                Dim strResultFilesFolder As String = System.IO.Path.Combine(resultFolderPath, "3-07")
                Dim DocFileFolder = System.IO.Path.Combine(resultFolderPath, "3-07_files")
                Dim strDocFileName As String = ""

                If _IsReview = False OrElse (_IsReview = True AndAlso fomExam.ReviewMode = fomExam.ReviewModes.Project) Then
                    strDocFileName = "mogi3-project3.docx"
                Else
                    strDocFileName = "mogi3-07.docx"
                End If

                ' The document is copied only when its source is the Result roster, as reattached
                ' by BeforeProject. With random order the project index prefixes the name, e.g.
                ' index 2 gives 2_mogi3-project3.docx.
                If strDataSourceName = System.IO.Path.Combine(resultFolderPath, "森のみどり会名簿.xlsx") Then
                    If _ExamQuest.IsRandom Then
                        Dim resultFileName As String = System.IO.Path.Combine(resultFolderPath, _ExamQuest.ProjectIndex & "_" & strDocFileName)
                        clsCommon.CopyFile(System.IO.Path.Combine(path, strDocFileName), resultFileName)
                    Else
                        clsCommon.CopyFile(System.IO.Path.Combine(path, strDocFileName), System.IO.Path.Combine(resultFolderPath, strDocFileName))
                    End If
                End If
                ' Subfolders are deleted one by one with errors ignored, then the folder itself;
                ' that last Delete is outside any Try.
                If IO.Directory.Exists(strResultFilesFolder) Then
                    For Each f As String In IO.Directory.GetDirectories(strResultFilesFolder)
                        Try
                            IO.Directory.Delete(f, True)
                        Catch ex As Exception

                        End Try
                    Next
                    IO.Directory.Delete(strResultFilesFolder, True)
                End If
                If IO.Directory.Exists(DocFileFolder) Then
                    For Each f As String In IO.Directory.GetDirectories(DocFileFolder)
                        Try
                            IO.Directory.Delete(f, True)
                        Catch ex As Exception

                        End Try
                    Next
                    IO.Directory.Delete(DocFileFolder, True)
                End If
            End If
        End If

        ' When not a task, the building-blocks template is backed up during the exam only, then
        ' removed from Word's building-blocks folder and from the Result folder.
        If isTask = False Then
            If mainForm.ExamEnd = False Then
                clsCommon.CopyFile(prjB, prjHistoryB)
            End If
            clsCommon.DeleteFile(prjB, 0)
            Dim rePrjB As String = System.IO.Path.Combine(resultFolderPath, "Building Blocks Midori.dotx")
            If System.IO.File.Exists(rePrjB) Then
                clsCommon.DeleteFile(rePrjB, 0)
            End If
        End If
    End Sub

    Public Overrides Sub AfterClose()
        MyBase.AfterClose()
        Dim BackupFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

        Dim strFilePath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
        Dim strDataFile As String = "森のみどり会名簿.xlsx"
        Dim dataFile As String = IO.Path.Combine(strFilePath, strDataFile)
        Dim resourcesFolderPath As String = clsMosBase.GetResourcesFolderPath(3)

        Dim prjB As String = "Building Blocks Midori.dotx"
        Dim buildingBlocksFile As String = System.IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), prjB)
        Dim backupBuildingBlocksFile As String = System.IO.Path.Combine(BackupFolderPath, prjB)

        Dim mainForm As fomExam = fomExam
        Dim recordfile As String = "record3-3-1.txt"
        Dim historyFilePath As String = System.IO.Path.Combine(strHistoryFolderPath, "3-07", recordfile)
        Dim historyFilesFolder As String = System.IO.Path.Combine(strHistoryFolderPath, "3-07_files")

        ' The study roster, the record and the backup files are removed whatever the exam state,
        ' so the next BeforeProject finds no record and starts fresh.
        If System.IO.File.Exists(dataFile) Then
            clsCommon.DeleteFile(dataFile, 0)
        End If
        If IO.File.Exists(historyFilePath) Then
            clsCommon.DeleteFile(historyFilePath, 0)
        End If
        If Directory.Exists(historyFilesFolder) Then
            Try
                Directory.Delete(historyFilesFolder, True)
            Catch ex As Exception

            End Try
        End If

        ' The building-blocks template and its backup are removed only in ALL or Project review
        ' mode.
        If fomExam.ReviewMode = fomExam.ReviewModes.ALL OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
            If IO.File.Exists(buildingBlocksFile) Then clsCommon.DeleteFile(buildingBlocksFile, 0)
            If IO.File.Exists(backupBuildingBlocksFile) Then clsCommon.DeleteFile(backupBuildingBlocksFile, 0)
        End If

    End Sub

End Class
