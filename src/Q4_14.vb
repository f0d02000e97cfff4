' Sets up, tears down and marks several Word exam questions, each a class overriding hooks of a
' project base class. For the mail-merge question, AfterProject saves the data-source path, query
' and record list to shift_jis text files under the history folder and moves the source workbook
' into a backup folder. BeforeProject reads those files back to reattach the source and restore
' which records are included. Other classes move a style template between the study folder, the
' quick-styles folder and the history backup around each project, then delete the copies on close.
' Two Mark overrides grade the active document: one checks that a template exists, the other
' inspects header XML in an extracted package folder.
Imports System.IO
Imports System.Linq
Imports System.Text
Imports log4net
Imports System.Xml.XPath
Imports Microsoft.Office.Interop.Word
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Handles the mail-merge question: its merge settings and source workbook are saved after the
''' project and restored before it, so they survive between sessions and at exam end.
''' </summary>
Public Class Q4_14
    Inherits Q4_Pj4Base
    Private logger As ILog = LogManager.GetLogger("LQ414")
    ''' <summary>
    ''' Core path on Desktop
    ''' </summary>
    ''' <remarks></remarks>
    Private path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    ''' <summary>
    ''' History folder path
    ''' </summary>
    ''' <remarks></remarks>
    Private strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
    ''' <summary>
    ''' Result path on Desktop
    ''' </summary>
    ''' <remarks></remarks>
    Private resultFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
    ''' <summary>
    ''' Text file whose first line is the merge source path and whose second line is its query
    ''' string. AfterProject writes it and BeforeProject reads it.
    ''' </summary>
    Private dataSourceName As String = "record4-4-1.txt"
    ''' <summary>
    ''' Text file with one active-record value per line. BeforeProject compares these lines against
    ''' record numbers to decide which records stay included.
    ''' </summary>
    Private dataSettingSourceName As String = "recordSetting4-4-1.txt"
    ''' <summary>
    ''' Reattaches the merge data source from the saved record file, or, when no file exists, opens
    ''' the default workbook sheet. At exam end it also restores the per-record inclusion flags.
    ''' Every failure is only logged.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        MyBase.BeforeProject(isTask)
        Try
            Dim objForm As fomExam = My.Forms.fomExam
            Dim backupPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup", "4-14")

            Dim dataSourceBackupPath As String = ""
            Dim dataSettingBackupPath As String = ""
            Dim objDoc As Microsoft.Office.Interop.Word.Document = _Word.App.ActiveDocument
            Dim oMM As Word.MailMerge = objDoc.MailMerge
            ' During the exam the files come from the history backup folder that AfterProject
            ' writes. At exam end they are read from a "4-14" subfolder of the study folder
            ' instead.
            If Not objForm.ExamEnd Then
                dataSourceBackupPath = IO.Path.Combine(backupPath, dataSourceName)
                dataSettingBackupPath = IO.Path.Combine(backupPath, dataSettingSourceName)
            Else
                dataSourceBackupPath = IO.Path.Combine(path, "4-14", dataSourceName)
                dataSettingBackupPath = IO.Path.Combine(path, "4-14", dataSettingSourceName)
            End If
            If IO.File.Exists(dataSourceBackupPath) Then
                Dim sourcePath As String = ""
                Dim dataName As String = ""
                ' ReadLine returns Nothing past the end of the file, so a one-line file leaves
                ' dataName empty and the guard below skips restoring.
                Using sr As New StreamReader(dataSourceBackupPath, System.Text.Encoding.GetEncoding("shift_jis"))
                    sourcePath = sr.ReadLine()
                    dataName = sr.ReadLine()
                    sr.Close()
                End Using
                ' At exam end outside review the workbook is looked for in the Result folder
                ' instead of the study folder.
                If objForm.ExamEnd AndAlso Not _IsReview AndAlso sourcePath = IO.Path.Combine(path, "会員リスト.xlsx") Then
                    sourcePath = sourcePath.Replace(path, resultFolderPath)
                End If
                ' Restoring needs a non-empty path that still exists on disk and a non-empty
                ' query. Otherwise nothing is reattached, and the fallback below does not run
                ' either.
                If Not String.IsNullOrEmpty(sourcePath) AndAlso IO.File.Exists(sourcePath) AndAlso Not String.IsNullOrEmpty(dataName) Then
                    ' The source is only re-opened at exam end outside review; in review the
                    ' document keeps whatever source it already has.
                    If objForm.ExamEnd AndAlso Not _IsReview Then
                        oMM.OpenDataSource(sourcePath, SQLStatement:=dataName)
                        objDoc.Save()
                    End If
                    If objForm.ExamEnd Then
                        ' The recipients dialog is shown with a timeout argument of 100, and the
                        ' document is saved before the inclusion flags are rewritten.
                        Dim dlgSaved As Word.Dialog = _Word.App.Application.Dialogs(Word.WdWordDialog.wdDialogMailMergeRecipients)
                        dlgSaved.Show(100)
                        objDoc.Save()
                        If IO.File.Exists(dataSettingBackupPath) Then
                            Dim recordList As New List(Of String)
                            Dim listRecords() As String = System.IO.File.ReadAllLines(dataSettingBackupPath, System.Text.Encoding.GetEncoding("shift_jis"))
                            recordList.AddRange(listRecords)
                            ' All records are excluded first, so only the numbers listed in the
                            ' setting file end up included. Starting at the first record matters
                            ' because the loop below moves forward one record per step.
                            oMM.DataSource.SetAllIncludedFlags(False)
                            oMM.DataSource.ActiveRecord = WdMailMergeActiveRecord.wdFirstDataSourceRecord

                            ' Example: with setting lines "1" and "3" and five records, the loop
                            ' includes records 1 and 3 and leaves 2, 4 and 5 excluded. Lines are
                            ' compared as exact strings.
                            For i As Integer = 1 To oMM.DataSource.RecordCount
                                If recordList.Contains(i.ToString()) Then
                                    oMM.DataSource.Included = True
                                End If
                                oMM.DataSource.ActiveRecord = Word.WdMailMergeActiveRecord.wdNextDataSourceRecord
                            Next
                            objDoc.Save()
                        End If
                    End If
                End If
            Else
                ' No saved record file exists, so the default workbook in the current study folder
                ' is opened with a query over its whole sheet.
                oMM.OpenDataSource(IO.Path.Combine(StudyCurrentFolderPath, "会員リスト.xlsx"), SQLStatement:="SELECT * FROM [会員リスト$]")
            End If
        Catch ex As Exception
            ' The exception is logged and swallowed, so the project still starts without a data
            ' source.
            logger.Error(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Before the exam ends, stores the merge settings and moves the source workbook into the
    ''' history backup folder. At exam end outside review, copies the answer document into the
    ''' Result folder and removes the result subfolders.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        Dim objForm As fomExam = My.Forms.fomExam
        Dim backupPath As String = IO.Path.Combine(strHistoryFolderPath, "4-14")
        Dim backupFilePath As String = IO.Path.Combine(strHistoryFolderPath, "4-14_files")
        Dim dataSourceBackupPath As String = IO.Path.Combine(backupPath, dataSourceName)
        Dim dataSettingBackupPath As String = IO.Path.Combine(backupPath, dataSettingSourceName)
        Dim oDoc As Microsoft.Office.Interop.Word.Document = _Word.App.ActiveDocument
        Dim strBuilder As New StringBuilder
        Dim fileName As String = oDoc.FullName
        Dim oMM As Word.MailMerge = oDoc.MailMerge
        ' Read before Office is closed below, because every later step compares against this path.
        Dim sourcePath As String = oMM.DataSource.Name
        Dim dataName As String = ""
        ' The query string is only read when a data source is attached. With no source, both lines
        ' written below carry empty values.
        If Not objForm.ExamEnd Then  'save recordSetting
            If Not String.IsNullOrEmpty(sourcePath) Then
                dataName = oMM.DataSource.QueryString
            End If
            If Not IO.Directory.Exists(backupPath) Then
                IO.Directory.CreateDirectory(backupPath)
            End If
            ' Each record index is made active in turn and the resulting ActiveRecord value is
            ' written as one line. BeforeProject later matches these lines against record numbers.
            For i As Integer = 1 To oMM.DataSource.RecordCount
                oMM.DataSource.ActiveRecord = i
                strBuilder.AppendLine(oMM.DataSource.ActiveRecord.ToString())
            Next
            ' The builder already ends with a newline, so WriteLine adds a trailing blank line. No
            ' record number matches an empty string, so that line has no effect when read back.
            Using sw As New StreamWriter(dataSettingBackupPath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                sw.WriteLine(strBuilder.ToString)
                sw.Close()
            End Using
            Using sw As New StreamWriter(dataSourceBackupPath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                sw.WriteLine(sourcePath)
                sw.WriteLine(dataName)
                sw.Close()
            End Using
        End If
        ' Office is closed before the workbook is copied or deleted, after all merge data has been
        ' read from the open document.
        _App.CloseOffice(False)
        If Not objForm.ExamEnd Then
            If IO.Directory.Exists(backupFilePath) Then
                IO.Directory.Delete(backupFilePath, True)
            End If
            Directory.CreateDirectory(backupFilePath)
            ' The workbook is backed up only when it is the attached source and sits directly in
            ' the study folder. It is copied into a freshly recreated backup folder first and
            ' deleted from the study folder only afterwards.
            Dim sourceI As String() = Directory.GetFiles(path)
            For Each s As String In sourceI
                If s = sourcePath AndAlso sourcePath = IO.Path.Combine(path, "会員リスト.xlsx") Then
                    clsCommon.CopyFile(s, IO.Path.Combine(backupFilePath, IO.Path.GetFileName(s)))
                End If
            Next
            Dim sourceX As String() = Directory.GetFiles(path)
            For Each s As String In sourceX
                If s = sourcePath AndAlso sourcePath = IO.Path.Combine(path, "会員リスト.xlsx") Then
                    IO.File.Delete(s)
                End If
            Next
        Else
            If Not _IsReview Then
                Dim resultPath As String = IO.Path.Combine(resultFolderPath, "4-14")
                Dim resultFilePath As String = IO.Path.Combine(resultFolderPath, "4-14_files")
                Dim fileNameX As String = ""
                ' Inside this branch _IsReview is False, so the first file name is always chosen
                ' here.
                If Not _IsReview OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                    fileNameX = "mogi4-project4.docx"
                Else
                    fileNameX = "mogi4-14.docx"
                End If
                ' The answer document is copied only when the source points at the Result-folder
                ' workbook, the path BeforeProject remaps to at exam end. For random exams the
                ' name is prefixed; for example, ProjectIndex 3 gives "3_mogi4-project4.docx".
                If sourcePath = IO.Path.Combine(resultFolderPath, "会員リスト.xlsx") Then
                    If Not _ExamQuest.IsRandom Then
                        clsCommon.CopyFile(IO.Path.Combine(path, fileNameX), IO.Path.Combine(resultFolderPath, fileNameX))
                    Else
                        Dim resultFile As String = IO.Path.Combine(resultFolderPath, _ExamQuest.ProjectIndex & "_" & fileNameX)
                        clsCommon.CopyFile(IO.Path.Combine(path, fileNameX), resultFile)
                    End If
                End If
                ' Subfolders are deleted one by one with errors ignored, then the folder itself is
                ' deleted recursively. A failure in that final delete is not caught.
                If IO.Directory.Exists(resultPath) Then
                    Dim direct As String() = Directory.GetDirectories(resultPath)
                    For Each s As String In direct
                        Try
                            Directory.Delete(s, True)
                        Catch ex As Exception
                        End Try
                    Next
                    Directory.Delete(resultPath, True)
                End If
                If IO.Directory.Exists(resultFilePath) Then
                    Dim direct As String() = Directory.GetDirectories(resultFilePath)
                    For Each s As String In direct
                        Try
                            Directory.Delete(s, True)
                        Catch ex As Exception
                        End Try
                    Next
                    Directory.Delete(resultFilePath, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' After the document closes, removes the study-folder workbook, the saved source record file
    ''' and the workbook backup folder. The record-setting file is left in place.
    ''' </summary>
    Public Overrides Sub AfterClose()
        Dim objForm As fomExam = My.Forms.fomExam
        Dim dataSourceBackupPath As String = IO.Path.Combine(strHistoryFolderPath, "4-14", dataSourceName)
        Dim backupFilePath As String = IO.Path.Combine(strHistoryFolderPath, "4-14_files")
        Dim sourcePath As String = IO.Path.Combine(path, "会員リスト.xlsx")
        Dim fileNameX As String = ""
        If _IsReview Then
            If My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                fileNameX = "mogi4-project4.docx"
            Else
                fileNameX = "mogi4-14.docx"
            End If
        Else
            fileNameX = "mogi4-14.docx"
        End If
        If IO.File.Exists(sourcePath) Then
            clsCommon.DeleteFile(sourcePath, 0)
        End If
        If System.IO.File.Exists(dataSourceBackupPath) Then
            System.IO.File.Delete(dataSourceBackupPath)
        End If
        ' A failure to delete the backup folder is ignored.
        If System.IO.Directory.Exists(backupFilePath) Then
            Try
                System.IO.Directory.Delete(backupFilePath, True)
            Catch ex As Exception

            End Try
        End If
    End Sub
End Class

''' <summary>
''' Moves the style templates for this project out of the study and quick-styles folders into the
''' history backup after the project, and deletes the leftover copies on close.
''' </summary>
Public Class Q4_15
    Inherits Q4_Pj5Base
    ''' <summary>
    ''' Logging
    ''' </summary>
    Private logger As ILog = LogManager.GetLogger("LQ415")
    ''' <summary>
    ''' Core path on Desktop
    ''' </summary>
    ''' <remarks></remarks>
    Private path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

    ''' <summary>
    ''' History path
    ''' </summary>
    ''' <remarks></remarks>
    Private strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")

    ''' <summary>
    ''' Resource folder
    ''' </summary>
    Private resoucesPath As String = clsMosBase.GetResourcesFolderPath(4)

    ''' <summary>
    ''' Result path
    ''' </summary>
    ''' <remarks></remarks>
    Private resultPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

    ''' <summary>
    ''' Quick styles path
    ''' </summary>
    ''' <remarks></remarks>
    Private quickStylePath As String = clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice)
    ''' <summary>
    ''' Office is closed before the base hook runs and before any template file is moved. Every
    ''' exception is swallowed.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        _App.CloseOffice(False)
        Try
            MyBase.AfterProject(isTask)
            Dim objForm As fomExam = My.Forms.fomExam
            Dim fileName As String = "給食試食会スタイルテンプレート.dotx"
            Dim resourceTemplatePath As String = IO.Path.Combine(resoucesPath, fileName)
            Dim desktopTemplatepath As String = IO.Path.Combine(path, fileName)
            Dim backupTemplatePath As String = IO.Path.Combine(strHistoryFolderPath, fileName)
            Dim resultTemplatePath As String = IO.Path.Combine(resultPath, fileName)
            ' During the exam the desktop template is copied into the history backup and then
            ' deleted. At exam end the backup and Result-folder copies are deleted instead.
            If Not objForm.ExamEnd Then
                If IO.File.Exists(desktopTemplatepath) Then
                    clsCommon.CopyFile(desktopTemplatepath, backupTemplatePath)
                    clsCommon.DeleteFile(desktopTemplatepath, 0)
                End If
            Else
                If IO.File.Exists(backupTemplatePath) Then
                    clsCommon.DeleteFile(backupTemplatePath, 0)
                End If
                If IO.File.Exists(resultTemplatePath) Then
                    clsCommon.DeleteFile(resultTemplatePath, 0)
                End If
            End If

            ' The quick-styles template is only handled when the project is not run as a single
            ' task.
            If isTask Then Return
            Dim fileNameX As String = "給食試食会.dotx"
            Dim resourceTemplateX As String = IO.Path.Combine(quickStylePath, fileNameX)
            Dim desktopTemplatePathX As String = IO.Path.Combine(path, fileNameX)
            Dim backupTemplatePathX As String = IO.Path.Combine(strHistoryFolderPath, fileNameX)
            Dim resultTemplatePathX As String = IO.Path.Combine(resultPath, fileNameX)
            ' The quick-styles template is moved to the backup during the exam, and at exam end it
            ' is deleted together with its Result-folder copy. At exam end no backup copy is made.
            If Not objForm.ExamEnd Then
                If IO.File.Exists(resourceTemplateX) Then
                    clsCommon.CopyFile(resourceTemplateX, backupTemplatePathX)
                    clsCommon.DeleteFile(resourceTemplateX, 0)
                End If
            Else
                If IO.File.Exists(resourceTemplateX) Then
                    clsCommon.DeleteFile(resourceTemplateX, 0)
                End If
                If IO.File.Exists(resultTemplatePathX) Then
                    clsCommon.DeleteFile(resultTemplatePathX, 0)
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Both cleanups run outside review and in project review mode. In question review, the first
    ''' runs only for question 15 and the second only for question 16.
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()

            Dim objForm As fomExam = My.Forms.fomExam
            If Not _IsReview OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 15 Then
                Dim fileNameX As String = "給食試食会スタイルテンプレート.dotx"
                Dim resourceTemplateX As String = IO.Path.Combine(resoucesPath, fileNameX)
                Dim desktopTemplatePathX As String = IO.Path.Combine(path, fileNameX)
                Dim backupTemplatePathX As String = IO.Path.Combine(strHistoryFolderPath, fileNameX)
                Dim resultTemplatePathX As String = IO.Path.Combine(resultPath, fileNameX)
                ' The style template copies are removed only while the exam has not ended.
                If Not objForm.ExamEnd Then
                    If IO.File.Exists(backupTemplatePathX) Then
                        clsCommon.DeleteFile(backupTemplatePathX, 0)
                    End If
                    If IO.File.Exists(desktopTemplatePathX) Then
                        clsCommon.DeleteFile(desktopTemplatePathX, 0)
                    End If
                End If
            End If


            If Not _IsReview OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 16 Then
                Dim filenameX As String = "給食試食会.dotx"
                Dim resourceTemplatePathX As String = IO.Path.Combine(quickStylePath, filenameX)
                Dim desktopTemplatepathX As String = IO.Path.Combine(path, filenameX)
                Dim backupTemplatePathX As String = IO.Path.Combine(strHistoryFolderPath, filenameX)
                Dim resultTemplatePathX As String = IO.Path.Combine(resultPath, filenameX)
                ' Removes the quick-styles template and its history backup regardless of exam end.
                If IO.File.Exists(resourceTemplatePathX) Then
                    clsCommon.DeleteFile(resourceTemplatePathX, 0)
                End If
                If IO.File.Exists(backupTemplatePathX) Then
                    clsCommon.DeleteFile(backupTemplatePathX, 0)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class

''' <summary>
''' Handles the question whose answer is a template saved into the quick-styles folder. It clears
''' that template after the task, on close, and grades the task by checking that the file exists.
''' </summary>
Public Class Q4_16
    Inherits Q4_Pj5Base
    ''' <summary>
    ''' Logging
    ''' </summary>
    Private logger As ILog = LogManager.GetLogger("LQ416")

    ''' <summary>
    ''' Core path on Desktop
    ''' </summary>
    ''' <remarks></remarks>
    Private path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

    ''' <summary>
    ''' History path
    ''' </summary>
    ''' <remarks></remarks>
    Private strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")

    ''' <summary>
    ''' Resource folder
    ''' </summary>
    Private resoucesPath As String = clsMosBase.GetResourcesFolderPath(4)

    ''' <summary>
    ''' Result path
    ''' </summary>
    ''' <remarks></remarks>
    Private resultPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

    ''' <summary>
    ''' Quick styles path
    ''' </summary>
    ''' <remarks></remarks>
    Private quickStylePath As String = clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice)
    ''' <summary>
    ''' Office is closed before the base hook runs. The quick-styles template is handled here only
    ''' when running as a single task, the reverse of the project-level handling in the previous
    ''' class.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        _App.CloseOffice(False)
        Try
            MyBase.AfterProject(isTask)
            If Not isTask Then Return
            Dim objForm As fomExam = My.Forms.fomExam
            Dim fileNameX As String = "給食試食会.dotx"
            Dim resourceTemplatePathX As String = IO.Path.Combine(quickStylePath, fileNameX)
            Dim desktopTemplatepathX As String = IO.Path.Combine(path, fileNameX)
            Dim backupTemplatePathX As String = IO.Path.Combine(strHistoryFolderPath, fileNameX)
            Dim resultTemplatePathX As String = IO.Path.Combine(resultPath, fileNameX)
            ' During the exam the template is backed up to the history folder and deleted from
            ' quick styles. At exam end it and its Result-folder copy are deleted without a
            ' backup.
            If Not objForm.ExamEnd Then
                If IO.File.Exists(resourceTemplatePathX) Then
                    clsCommon.CopyFile(resourceTemplatePathX, backupTemplatePathX)
                    clsCommon.DeleteFile(resourceTemplatePathX, 0)
                End If
            Else
                If IO.File.Exists(resourceTemplatePathX) Then
                    clsCommon.DeleteFile(resourceTemplatePathX, 0)
                End If
                If IO.File.Exists(resultTemplatePathX) Then
                    clsCommon.DeleteFile(resultTemplatePathX, 0)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()
            Dim objForm As fomExam = My.Forms.fomExam
            If Not _IsReview OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 16 Then
                Dim fileNameX As String = "給食試食会.dotx"
                Dim resourceTemplatePathX As String = IO.Path.Combine(quickStylePath, fileNameX)
                Dim desktopTemplatepathX As String = IO.Path.Combine(path, fileNameX)
                Dim backupTemplatePathX As String = IO.Path.Combine(strHistoryFolderPath, fileNameX)
                Dim resultTemplatePathX As String = IO.Path.Combine(resultPath, fileNameX)
                If IO.File.Exists(resourceTemplatePathX) Then
                    clsCommon.DeleteFile(resourceTemplatePathX, 0)
                End If
                If IO.File.Exists(backupTemplatePathX) Then
                    clsCommon.DeleteFile(backupTemplatePathX, 0)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Passes only when the expected template file exists in the quick-styles folder. Any exception
    ''' records a failure instead.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        logger.Info("QE01")
        Try
            Dim objDoc As Microsoft.Office.Interop.Word.Document = _Word.App.ActiveDocument
            Dim quickStylePath As String = clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice)
            result.AddResult(IO.File.Exists(IO.Path.Combine(quickStylePath, "給食試食会.dotx")))
            ' Clears the document's undo history after grading.
            objDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            result.AddResult(False)
        End Try
        logger.Info("QE02")
        Return result.IsRight()
    End Function
End Class

''' <summary>
''' Grades header content by reading XML parts of the document's package from an extracted folder
''' named "__" followed by the document name.
''' </summary>
Public Class Q4_17
    Inherits Q4_Pj5Base
    Private logger As ILog = LogManager.GetLogger("LQ417")
    ''' <summary>
    ''' Every header that contains a field adds one result, true when it holds exactly two text
    ''' elements. A final result adds the field check of the last field-bearing header, so all of
    ''' these must be true to pass.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        logger.Info("QE01")
        Dim result As New clsResult
        Dim strFolder = ""
        Try
            Dim xDoc As New System.Xml.XmlDocument()
            Dim xTable As System.Xml.XmlNameTable = xDoc.NameTable()
            Dim xNamespaceManager As New System.Xml.XmlNamespaceManager(xTable)
            clsXml.AddNamespace(xNamespaceManager)
            xDoc.LoadXml(_Word.App.ActiveDocument.WordOpenXML)
            Dim objDoc As Microsoft.Office.Interop.Word.Document = _Word.App.ActiveDocument
            Dim countHeader As Integer = 0
            Dim blnChk05 As Boolean = False
            ' The XML loaded from WordOpenXML is replaced here by document.xml from the extracted
            ' folder, and each header file then overwrites it in turn.
            strFolder = IO.Path.Combine(StudyCurrentFolderPath, "__" & objDoc.Name)
            xDoc.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(strFolder, "word\document.xml")))
            Dim filePaths() As String = System.IO.Directory.GetFiles(strFolder & "\word",
                                 "*", System.IO.SearchOption.TopDirectoryOnly)
            For Each f As String In filePaths
                ' Takes the file name after the last backslash, so only files named like
                ' "header1.xml" directly under "word" are counted.
                Dim removePath As String = f.Substring(f.LastIndexOf("\") + 1, f.Length - f.LastIndexOf("\") - 1)
                If removePath.StartsWith("header") AndAlso removePath.EndsWith(".xml") Then
                    countHeader = countHeader + 1
                End If
            Next
            ' Headers are assumed to be numbered 1 to countHeader. For example, three header files
            ' give header1 through header3. A gap in the numbering makes ReadAllText throw, and
            ' the catch below records a failure.
            For i = 1 To countHeader
                xDoc.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(strFolder, "word\header" & i & ".xml")))
                Dim xElm As System.Xml.XmlElement = xDoc.DocumentElement
                ' Headers with neither a simple field nor a field instruction add no results and
                ' do not change blnChk05.
                If xElm.GetElementsByTagName("w:fldSimple").Count = 0 AndAlso xElm.GetElementsByTagName("w:instrText").Count = 0 Then
                    Continue For
                End If

                ' Simple fields take precedence. Complex field instructions are checked only when
                ' the header has no simple field.
                If xDoc.SelectNodes("//w:p/w:fldSimple", xNamespaceManager).Count > 0 Then
                    blnChk05 = Check01(xDoc)
                ElseIf xDoc.SelectNodes("//w:p/w:r/w:instrText", xNamespaceManager).Count > 0 Then
                    blnChk05 = Check02(xDoc)
                End If
                result.AddResult(xElm.GetElementsByTagName("w:t").Count = 2)
            Next
            result.AddResult(blnChk05)
            objDoc.UndoClear()
        Catch ex As Exception
            ' Any exception, including a missing extracted folder, records a failure.
            result.AddResult(False)
        End Try
        Return result.IsRight
    End Function

    ''' <summary>
    ''' Returns True once a paragraph whose trimmed text is exactly "Vol.23" is reached at or after
    ''' a paragraph containing the expected simple field instruction.
    ''' </summary>
    Private Function Check01(xDoc As System.Xml.XmlDocument) As Boolean
        Dim xtable As System.Xml.XmlNameTable = xDoc.NameTable()
        Dim xsmgr As New System.Xml.XmlNamespaceManager(xtable)
        clsXml.AddNamespace(xsmgr)
        Dim blnret05 As Boolean = False
        Dim xNodes As System.Xml.XmlNodeList = xDoc.SelectNodes("//w:p", xsmgr)
        Dim blnChk501 = 0
        For Each xNode As System.Xml.XmlNode In xNodes
            ' Only a fldSimple that is a direct child of the paragraph is seen. The flag, once
            ' set, stays set for the following paragraphs.
            If xNode("w:fldSimple") IsNot Nothing Then
                If clsOfficeQuest.CompStr(xNode("w:fldSimple").Attributes("w:instr").Value.Trim(), "SUBJECT \* FirstCap \* MERGEFORMAT") Then
                    blnChk501 = 1
                End If
            End If
            If xNode.InnerText IsNot Nothing Then
                If xNode.InnerText.Trim() = "Vol.23" And blnChk501 = 1 Then
                    blnret05 = True
                    Exit For
                End If
            End If
        Next
        Return blnret05
    End Function

    ''' <summary>
    ''' Handles complex fields: the instruction is searched in runs that are children of each
    ''' paragraph, and the text match is a substring search on the whole paragraph.
    ''' </summary>
    Private Function Check02(xDoc As System.Xml.XmlDocument) As Boolean
        Dim xtable As System.Xml.XmlNameTable = xDoc.NameTable()
        Dim xsmgr As New System.Xml.XmlNamespaceManager(xtable)
        clsXml.AddNamespace(xsmgr)
        Dim blnret05 As Boolean = False
        Dim xNodes As System.Xml.XmlNodeList = xDoc.SelectNodes("//w:p", xsmgr)
        Dim blnChk501 = 0
        For Each xNode As System.Xml.XmlNode In xNodes
            ' The inner Exit For only leaves the run loop, so the check after it is needed to stop
            ' scanning paragraphs.
            For Each xChildNode As System.Xml.XmlNode In xNode
                If xChildNode("w:instrText") IsNot Nothing Then
                    If clsOfficeQuest.CompStr(xChildNode("w:instrText").InnerText.Trim(), "SUBJECT \* FirstCap \* MERGEFORMAT") Then blnChk501 = 1
                End If
                If xChildNode.InnerText IsNot Nothing Then
                    ' Uses IndexOf, so "Vol.23" may appear with other text in the same paragraph,
                    ' unlike the exact match in Check01.
                    If xNode.InnerText.IndexOf("Vol.23") > -1 And blnChk501 = 1 Then
                        blnret05 = True
                        Exit For
                    End If
                End If
            Next
            If blnret05 Then Exit For
        Next
        Return blnret05
    End Function
End Class
