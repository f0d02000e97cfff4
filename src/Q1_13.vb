' Keeps a Word mail-merge link to the roster workbook alive across a task, and grades the merged
' letter. AfterProject saves the active document's data source path and query string as two
' Shift-JIS lines in a history record file. If the data source is the study-folder roster, it
' backs that workbook up and removes it from the study folder. BeforeProject reads the record back
' and, after the exam, re-opens the data source from the Result copy and saves the document. Mark
' checks the document type, the linked path and the document XML, and AfterClose removes the
' roster, the record and the backup folder.
Imports MOS365.MOSGlobal
Imports System.Windows.Forms
Imports System.IO
Imports Microsoft.Office.Interop
Public Class Q1_13
    Inherits Q1_Pj3Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ113")
    ''' <summary>
    ''' Study folder on the desktop under _StudyDocumentsFolderName and _StudyFolderName; the roster
    ''' and the question documents are expected here.
    ''' </summary>
    Private path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
    ''' <summary>
    ''' Backup root under the history folder; the "1-13" and "1-13_files" subfolders used by
    ''' AfterProject and AfterClose are built beneath it.
    ''' </summary>
    Private strHistoryFolderPath As String = IO.Path.Combine(GetHistoyFolderPath(), "backup") '履歴用フォルダ名
    ''' <summary>
    ''' Result folder beside the study folder; after the exam, the roster and the copied question
    ''' document are looked up here.
    ''' </summary>
    Private resultFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, "Result")
    ''' <summary>
    ''' Name of the two-line record file: the first line is the data source path and the second is
    ''' the query string.
    ''' </summary>
    Private dataSourceName As String = "record1-3-4.txt"
    ''' <summary>
    ''' The roster in the study folder; AfterProject deletes it at the end of every task run,
    ''' whether or not the exam has ended.
    ''' </summary>
    Private mailMergeFilePath As String = IO.Path.Combine(path, "1年1組名簿.xlsx")

    Public Overrides Sub BeforeProject(isTask As Boolean)
        MyBase.BeforeProject(isTask)
        If isTask Then
            Try
                Dim fom = fomExam
                ' Same folder that AfterProject writes the record into (strHistoryFolderPath plus
                ' "1-13"), built here from GetHistoyFolderPath directly.
                Dim projectHistoryFolderPath = IO.Path.Combine(GetHistoyFolderPath(), "backup", "1-13")
                Dim dataSourceFilePath As String = ""
                Dim wdApp = _Word.App

                Dim aDoc = wdApp.ActiveDocument
                Dim mailmerge = aDoc.MailMerge
                ' During the exam the record is read from the history backup; after it, from a
                ' "1-13" subfolder of the study folder.
                If Not fom.ExamEnd Then
                    dataSourceFilePath = IO.Path.Combine(projectHistoryFolderPath, dataSourceName)
                Else
                    dataSourceFilePath = IO.Path.Combine(path, "1-13", dataSourceName)
                End If

                If IO.File.Exists(dataSourceFilePath) Then
                    Dim dataSource As String = ""
                    Dim strQuery As String = ""
                    ' Shift-JIS must match the encoding AfterProject writes with, or Japanese
                    ' paths would not compare equal. A missing second line leaves strQuery as
                    ' Nothing, which the check below rejects.
                    Using sr As New IO.StreamReader(dataSourceFilePath, System.Text.Encoding.GetEncoding("shift_jis"))
                        dataSource = sr.ReadLine
                        strQuery = sr.ReadLine
                        sr.Close()
                    End Using
                    Dim dataStudentPath1 As String = IO.Path.Combine(path, "1年1組名簿.xlsx")
                    ' After the exam, outside review, the study-folder student list is swapped for
                    ' the copy under Result before its existence is checked, so the merge points at
                    ' the graded copy.
                    If fom.ExamEnd And Not _IsReview AndAlso dataSource = dataStudentPath1 Then
                        dataSource = dataSource.Replace(path, resultFolderPath)
                    End If
                    ' Re-linking needs an existing data source file and a non-empty query. A
                    ' record whose first line is empty, written when no data source was attached,
                    ' skips it.
                    If Not String.IsNullOrEmpty(dataSource) AndAlso IO.File.Exists(dataSource) AndAlso Not String.IsNullOrEmpty(strQuery) Then
                        If fom.ExamEnd And Not _IsReview Then

                            ' The query goes in the thirteenth argument, SQLStatement, of
                            ' MailMerge.OpenDataSource; the other optional arguments keep their
                            ' defaults. Saving afterwards stores the new link in the document
                            ' file.
                            mailmerge.OpenDataSource(dataSource, , , , , , , , , , , , strQuery)
                            aDoc.Save()
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any failure is logged and swallowed, so the project still opens, only without
                ' the restored link.
                logger.Error(ex.ToString)
            End Try
        End If
    End Sub

    Public Overrides Sub AfterProject(isTask As Boolean)
        If isTask Then 'タスクの処理

            Dim fom = fomExam
            ' The record goes in "1-13"; the roster backup goes in the sibling folder
            ' "1-13_files".
            Dim projectHistoryFolderPath = IO.Path.Combine(strHistoryFolderPath, "1-13")
            Dim projectHistoryFolderFilePath = IO.Path.Combine(strHistoryFolderPath, "1-13_files")
            Dim dataSourceFilePath As String = IO.Path.Combine(projectHistoryFolderPath, dataSourceName)
            Dim wdApp = _Word.App
            Dim sb As New System.Text.StringBuilder
            Dim aDoc = wdApp.ActiveDocument
            Dim docName = aDoc.FullName
            Dim mailmerge = aDoc.MailMerge
            ' Captured before CloseOffice below, while the Word document is still open.
            Dim dataSource As String = mailmerge.DataSource.Name
            Dim strQuery As String = ""
            If Not fom.ExamEnd Then
                ' QueryString is read only when a data source is attached; otherwise an empty
                ' second line is written.
                If Not String.IsNullOrEmpty(dataSource) Then
                    strQuery = mailmerge.DataSource.QueryString
                End If

                If Not IO.Directory.Exists(projectHistoryFolderPath) Then
                    IO.Directory.CreateDirectory(projectHistoryFolderPath)
                End If
                ' Passing False overwrites any earlier record. It writes the two lines in the
                ' order and encoding BeforeProject reads.
                Using sw As New IO.StreamWriter(dataSourceFilePath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                    sw.WriteLine(dataSource)
                    sw.WriteLine(strQuery)
                    sw.Close()
                End Using
            End If

            ' Office is closed only after every Word value has been captured; the file copies and
            ' deletes below follow.
            _App.CloseOffice(False)

            If Not fom.ExamEnd Then
                ' The backup folder is recreated empty on each run, so it holds at most the roster
                ' from this run.
                If IO.Directory.Exists(projectHistoryFolderFilePath) Then
                    IO.Directory.Delete(projectHistoryFolderFilePath, True)
                End If
                IO.Directory.CreateDirectory(projectHistoryFolderFilePath)

                ' Only the file equal to the data source is copied, and only when that data source
                ' is the study-folder roster. Any other data source leaves the study folder
                ' untouched. The copy loop finishes before the delete loop, so the backup exists
                ' before the original is removed.
                Dim files = IO.Directory.GetFiles(path)
                For Each f In files
                    If f = dataSource AndAlso dataSource = IO.Path.Combine(path, "1年1組名簿.xlsx") Then
                        clsCommon.CopyFile(f, IO.Path.Combine(projectHistoryFolderFilePath, IO.Path.GetFileName(f)))
                    End If
                Next

                For Each f In IO.Directory.GetFiles(path)
                    If f = dataSource AndAlso dataSource = IO.Path.Combine(path, "1年1組名簿.xlsx") Then
                        clsCommon.DeleteFile(f, 0)
                    End If
                Next
            Else
                ' After the exam and outside review, the question document is copied to Result
                ' only when the merge points at the Result roster, which BeforeProject sets.
                If Not _IsReview Then
                    Dim projectResultFolderPath = IO.Path.Combine(resultFolderPath, "1-13")
                    Dim projectResultFolderFilePath = IO.Path.Combine(resultFolderPath, "1-13_files")
                    Dim questFileName As String = ""
                    If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                        questFileName = "mogi1-project3.docx"
                    Else
                        questFileName = "mogi1-13.docx"
                    End If
                    If dataSource = IO.Path.Combine(resultFolderPath, "1年1組名簿.xlsx") Then
                        If Not _ExamQuest.IsRandom Then
                            clsCommon.CopyFile(IO.Path.Combine(path, questFileName), IO.Path.Combine(resultFolderPath, questFileName))
                        Else
                            ' With random ordering, the copy name gets the project index and "_"
                            ' in front; an index of 3 gives "3_mogi1-project3.docx".
                            Dim resultFilePath As String = IO.Path.Combine(resultFolderPath, _ExamQuest.ProjectIndex() & "_" & questFileName)
                            clsCommon.CopyFile(IO.Path.Combine(path, questFileName), resultFilePath)
                        End If
                    End If

                    ' Subfolders are deleted first with their errors ignored; the final recursive
                    ' delete of the folder itself is not caught.
                    If IO.Directory.Exists(projectResultFolderPath) Then
                        For Each f In IO.Directory.GetDirectories(projectResultFolderPath)
                            Try
                                IO.Directory.Delete(f, True)
                            Catch ex As Exception

                            End Try
                        Next
                        IO.Directory.Delete(projectResultFolderPath, True)
                    End If

                    If IO.Directory.Exists(projectResultFolderFilePath) Then
                        For Each f In IO.Directory.GetDirectories(projectResultFolderFilePath)
                            Try
                                IO.Directory.Delete(f, True)
                            Catch ex As Exception

                            End Try
                        Next
                        IO.Directory.Delete(projectResultFolderFilePath, True)
                    End If
                End If
            End If

            ' Runs in every task path, so the study-folder roster is gone after each task run.
            If IO.File.Exists(mailMergeFilePath) Then
                clsCommon.DeleteFile(mailMergeFilePath, 0)
            End If
        End If
    End Sub

    Public Overrides Sub AfterClose()
        MyBase.AfterClose()

        Dim fom = fomExam
        Dim projectHistoryFolderPath = IO.Path.Combine(strHistoryFolderPath, "1-13")
        Dim projectHistoryFolderFilePath = IO.Path.Combine(strHistoryFolderPath, "1-13_files")
        Dim dataSourceFilePath As String = IO.Path.Combine(projectHistoryFolderPath, dataSourceName)
        ' Cleanup removes the study-folder roster and the record file, then the backup folder.
        ' Errors are ignored only for the folder delete; the "1-13" folder itself is left in
        ' place.
        Dim dataStudentPath As String = IO.Path.Combine(path, "1年1組名簿.xlsx")
        If IO.File.Exists(dataStudentPath) Then
            clsCommon.DeleteFile(dataStudentPath, 0)
        End If
        If IO.File.Exists(dataSourceFilePath) Then
            clsCommon.DeleteFile(dataSourceFilePath, 0)
        End If
        If IO.Directory.Exists(projectHistoryFolderFilePath) Then
            Try
                IO.Directory.Delete(projectHistoryFolderFilePath, True)
            Catch ex As Exception

            End Try

        End If
    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        logger.Info("QE01")
        Dim unzipFilePath As String = ""
        logger.Info("QE01")
        Try
            Dim fom = fomExam
            Dim wXmlDoc As New Xml.XmlDocument
            Dim nt As Xml.XmlNameTable = wXmlDoc.NameTable
            Dim nsmgr As New Xml.XmlNamespaceManager(nt)
            AddNamespace(nsmgr)
            Dim aDoc = _Word.App.ActiveDocument
            Dim mailmerge = aDoc.MailMerge
            Dim dataStudentPath As String = ""
            Dim dataStudentFileName = "1年1組名簿.xlsx"
            ' After the exam and outside review, the expected data source is the Result roster;
            ' otherwise it is the study-folder roster. If the expected file is missing, a single
            ' False result is added.
            If fom.ExamEnd And Not _IsReview Then
                dataStudentPath = IO.Path.Combine(resultFolderPath, dataStudentFileName)
            Else
                dataStudentPath = IO.Path.Combine(path, dataStudentFileName)
            End If
            If IO.File.Exists(dataStudentPath) Then
                Dim nameCount As Integer = 0
                Dim nameExistsFlag As Integer = 0

                ' The first two results are that the main document is a form letter and that the
                ' linked data source matches the expected roster path.
                result.AddResult(aDoc.MailMerge.MainDocumentType = Word.WdMailMergeMainDocType.wdFormLetters)
                result.AddResult(clsOfficeQuest.CompPathName(mailmerge.DataSource.Name, dataStudentPath))

                ' Reads document.xml from a "__"-prefixed folder under StudyCurrentFolderPath,
                ' which must already hold the unpacked document. If it is absent, ReadAllText
                ' throws and the catch adds False.
                unzipFilePath = IO.Path.Combine(StudyCurrentFolderPath, "__" & aDoc.Name)
                Dim documentFilePath As String() = {IO.Path.Combine(unzipFilePath, "word\document.xml")}
                wXmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(documentFilePath(0)))

                '段落を取得する
                Dim elements As Xml.XmlNodeList = wXmlDoc.SelectNodes("//w:document/w:body/w:p", nsmgr)
                ' A paragraph holding a MERGEFIELD for 保護者氏名 in any of the three accepted forms
                ' adds a result for whether "様" appears in that same paragraph. It also raises
                ' nameExistsFlag.
                For Each Element As Xml.XmlNode In elements
                    If Not Element.InnerText Is Nothing AndAlso Element.InnerXml.Trim.Length > 0 Then

                        If clsOfficeQuest.IsInnerStr(Element.InnerXml.Trim, "MERGEFIELD 保護者氏名") OrElse
                            clsOfficeQuest.IsInnerStr(Element.InnerXml.Trim, "MERGEFIELD ""保護者氏名"" ") OrElse
                            (clsOfficeQuest.IsInnerStr(Element.InnerXml.Trim, "保護者氏名") AndAlso clsOfficeQuest.IsInnerStr(Element.InnerXml.Trim, "MERGEFIELD")) Then
                            result.AddResult(clsOfficeQuest.IsInnerStr(Element.InnerXml.Trim, "様"))
                            nameExistsFlag = 1
                        End If
                    End If

                    ' The first run text containing "様" after the flag is raised counts once and
                    ' clears the flag. Because this runs right after the paragraph check, a field
                    ' followed by 様 in the same paragraph counts. Two such paragraphs give
                    ' nameCount 2 and fail below.
                    Dim runElements As Xml.XmlNodeList = Element.SelectNodes("w:r", nsmgr)
                    For Each r As Xml.XmlNode In runElements
                        If Not r("w:t") Is Nothing AndAlso r("w:t").InnerText.Trim.Length > 0 Then
                            If clsOfficeQuest.IsInnerStr(r("w:t").InnerText, "様") AndAlso nameExistsFlag = 1 Then
                                nameCount += 1
                                nameExistsFlag = 0
                            End If
                        End If
                    Next
                Next
                ' Exactly one name-plus-honorific pairing is accepted.
                result.AddResult(nameCount = 1)

                ' Empties Word's undo stack after grading.
                aDoc.UndoClear()
            Else
                result.AddResult(False)
            End If
        Catch ex As Exception
            logger.Warn("QE03")
            result.AddResult(False)
        End Try

        logger.Info("QE02")

        Return result.IsRight
    End Function


End Class
