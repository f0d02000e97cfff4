' Keeps a mail merge task's data source across exam sessions and grades the result. During the
' exam, AfterProject writes the merge's data source path and query to a Shift_JIS record, then
' moves the source workbook into a backup folder. After the exam, BeforeProject reads that record
' back and, outside review, reattaches the source to the active document and saves it.
' AfterProject must read the data source before Office is closed. AfterClose removes the workbook,
' the record and the backup folder. Mark scans the unpacked document XML for name merge fields
' that are followed by the honorific 様.
Imports Microsoft.Office.Interop.Word
Imports MOS365.clsOfficeQuest

Public Class Q5_25
    Inherits Q5_Pj8Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ525")
    ''' <summary>
    ''' Study folder on the desktop; both the workbook and the per-task 5-25 subfolder are resolved
    ''' under it.
    ''' </summary>
    Private path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    ''' <summary>
    ''' Backup area under the history folder; the record sits in its 5-25 subfolder and the workbook
    ''' backup in 5-25_files.
    ''' </summary>
    Private strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    Private resultFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
    ''' <summary>
    ''' Record written by AfterProject and read by BeforeProject: line one is the data source path,
    ''' line two the query string.
    ''' </summary>
    Private dataSourceName As String = "record5-8-1.txt"

    Public Overrides Sub BeforeProject(isTask As Boolean)
        MyBase.BeforeProject(isTask)

        ' Any failure here is swallowed, so an unreadable record or missing active document never
        ' stops the project from starting.
        Try
            Dim objEx As fomExam = fomExam
            ' Same location AfterProject writes the record to during the exam.
            Dim strHistoryFullFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup", "5-25")
            Dim strFullPath As String = ""
            Dim oDoc As Document = _Word.App.ActiveDocument
            Dim oMerge As MailMerge = oDoc.MailMerge
            ' During the exam the record comes from the history backup; after it, from the 5-25
            ' subfolder of the study folder.
            If Not objEx.ExamEnd Then
                strFullPath = IO.Path.Combine(strHistoryFullFolderPath, dataSourceName)
            Else
                strFullPath = IO.Path.Combine(path, "5-25", dataSourceName)
            End If
            If IO.File.Exists(strFullPath) Then
                Dim strDs As String = ""
                Dim strQs As String = ""
                ' Shift_JIS matches the encoding AfterProject writes with, so Japanese paths
                ' round-trip; a missing second line leaves strQs Nothing, which the empty check
                ' below treats as no query.
                Using sr As New IO.StreamReader(strFullPath, Text.Encoding.GetEncoding("shift_jis"))
                    strDs = sr.ReadLine()
                    strQs = sr.ReadLine()
                    sr.Close()
                End Using
                ' After the exam has ended, outside review mode, the workbook in the study folder is
                ' redirected to the copy of the same name under Result before its existence is
                ' checked. For example, …\<study folder>\モニター会員.xlsx becomes …\Result\モニター会員.xlsx.
                If objEx.ExamEnd AndAlso Not _IsReview AndAlso strDs = IO.Path.Combine(path, "モニター会員.xlsx") Then
                    strDs = strDs.Replace(path, resultFolderPath)
                End If
                ' The merge is reattached only when the source file exists, a query was recorded,
                ' and the exam has ended outside review; during the exam or in review the record
                ' is read but nothing is applied.
                If Not String.IsNullOrEmpty(strDs) AndAlso IO.File.Exists(strDs) Then

                    If Not String.IsNullOrEmpty(strQs) Then

                        If objEx.ExamEnd AndAlso Not _IsReview Then

                            ' Opening the source with the recorded query brings back the
                            ' examinee's filtering or sorting, and saving keeps it in the file on
                            ' disk.
                            oMerge.OpenDataSource(strDs, SQLStatement:=strQs)

                            oDoc.Save()
                        End If

                    End If

                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Persists the merge settings and cleans up the data files; the data source name is taken from
    ''' the live document before CloseOffice, and every later step uses only that copy.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        Dim objEx As fomExam = fomExam
        Dim strHistoryFullFolderPath As String = IO.Path.Combine(strHistoryFolderPath, "5-25")
        Dim strHistoryFullChartFolderPath As String = IO.Path.Combine(strHistoryFolderPath, "5-25_files")
        Dim strHisyoryFullPath As String = IO.Path.Combine(strHistoryFullFolderPath, dataSourceName)

        Dim oDoc As Document = _Word.App.ActiveDocument

        Dim oChart As New System.Text.StringBuilder
        Dim sFilleName = oDoc.FullName
        Dim oMerge As MailMerge = oDoc.MailMerge
        Dim strDs As String = oMerge.DataSource.Name
        Dim strQs As String = ""
        If Not objEx.ExamEnd Then
            ' The query string is only read when a data source is attached; with none, an empty
            ' second line is written.
            If Not String.IsNullOrEmpty(strDs) Then
                strQs = oMerge.DataSource.QueryString
            End If

            If Not IO.Directory.Exists(strHistoryFullFolderPath) Then
                IO.Directory.CreateDirectory(strHistoryFullFolderPath)
            End If

            ' False overwrites any previous record, so only the latest session's settings are
            ' kept.
            Using sr As New IO.StreamWriter(strHisyoryFullPath, False, Text.Encoding.GetEncoding("shift_jis"))
                sr.WriteLine(strDs)
                sr.WriteLine(strQs)
                sr.Close()
            End Using
        End If
        _App.CloseOffice(False)

        If Not objEx.ExamEnd Then

            ' The backup folder is recreated empty each time, so a workbook from an earlier
            ' session is never left beside the current one.
            If IO.Directory.Exists(strHistoryFullChartFolderPath) Then
                IO.Directory.Delete(strHistoryFullChartFolderPath, True)
            End If

            IO.Directory.CreateDirectory(strHistoryFullChartFolderPath)

            ' The first loop copies the workbook into the backup and the second deletes it from
            ' the study folder; the copy must finish first or the examinee's workbook would be
            ' lost.
            For Each sfile As String In IO.Directory.GetFiles(path) '試験開始時フォルダのファイル全てループ
                Select Case sfile
                    Case IO.Path.Combine(path, "モニター会員.xlsx")
                        IO.File.Copy(sfile, IO.Path.Combine(strHistoryFullChartFolderPath, IO.Path.GetFileName(sfile)), True)
                End Select
            Next

            For Each sfile As String In IO.Directory.GetFiles(path) '試験開始時フォルダのファイル全てループ
                Select Case sfile
                    Case IO.Path.Combine(path, "モニター会員.xlsx")
                        IO.File.Delete(sfile)
                End Select
            Next

        Else '試験終了時
            If Not _IsReview Then

                Dim strResultFullFolderPath As String = IO.Path.Combine(resultFolderPath, "5-25")
                Dim strResultFullChartFolderPath As String = IO.Path.Combine(resultFolderPath, "5-25_files")

                ''一旦デスクトップ＞MOS＞2020年度用＞Result＞元ファイルからコピーしたものをリネーム
                Dim strName = ""
                If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                    strName = "mogi5-project8.docx"
                Else
                    strName = "mogi5-25.docx"

                End If

                ' The project document is copied into Result only when the merge points at the
                ' workbook in Result, as BeforeProject arranges after the exam; in random order
                ' the copy is prefixed with the project index, e.g. index 3 gives
                ' 3_mogi5-project8.docx.
                If strDs = IO.Path.Combine(resultFolderPath, "モニター会員.xlsx") Then
                    If Not _ExamQuest.IsRandom Then
                        clsCommon.CopyFile(IO.Path.Combine(path, strName), IO.Path.Combine(resultFolderPath, strName))
                    Else
                        Dim strAllName As String = IO.Path.Combine(resultFolderPath, _ExamQuest.ProjectIndex & "_" & strName)
                        clsCommon.CopyFile(IO.Path.Combine(path, strName), strAllName)
                    End If


                End If

                ' Each subfolder of the Result task folder is deleted separately with failures
                ' ignored, then the folder itself is removed recursively.
                If IO.Directory.Exists(strResultFullFolderPath) Then
                    Dim asDirctinary() As String = IO.Directory.GetDirectories(strResultFullFolderPath)
                    For Each sfolder As String In asDirctinary
                        Try
                            IO.Directory.Delete(sfolder, True)
                        Catch ex As Exception

                        End Try
                    Next

                    IO.Directory.Delete(strResultFullFolderPath, True)
                End If

                ' Same cleanup for the chart folder under Result.
                If IO.Directory.Exists(strResultFullChartFolderPath) Then
                    Dim asDirctinary() As String = IO.Directory.GetDirectories(strResultFullChartFolderPath)
                    For Each sfolder As String In asDirctinary
                        Try
                            IO.Directory.Delete(sfolder, True)
                        Catch ex As Exception

                        End Try
                    Next

                    IO.Directory.Delete(strResultFullChartFolderPath, True)

                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes what the task left behind once the document is closed: the workbook in the study
    ''' folder, the record, and the workbook backup folder, ignoring errors on that last delete.
    ''' </summary>
    Public Overrides Sub AfterClose()

        Dim objEx As fomExam = fomExam
        Dim strData = IO.Path.Combine(path, "モニター会員.xlsx")
        Dim strHisyotyPath As String = IO.Path.Combine(strHistoryFolderPath, "5-25", dataSourceName)
        Dim strHistoyChart = IO.Path.Combine(strHistoryFolderPath, "5-25_files")

        If IO.File.Exists(strData) Then
            clsCommon.DeleteFile(strData, 0)
        End If

        If IO.File.Exists(strHisyotyPath) Then
            IO.File.Delete(strHisyotyPath)
        End If

        If IO.Directory.Exists(strHistoyChart) Then
            Try
                IO.Directory.Delete(strHistoyChart, True)
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Correct only when exactly two name merge fields are each followed by a run containing 様.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim objRes As New clsResult
        logger.Info("QE01")
        Try

            Dim oDoc As Document = _Word.App.ActiveDocument

            Dim oXDoc As New Xml.XmlDocument
            Dim oNameTable As Xml.XmlNameTable = oXDoc.NameTable
            Dim oNsmgr As New Xml.XmlNamespaceManager(oNameTable)
            Call clsXml.AddNamespace(oNsmgr)
            Dim oDoc1 As Document = _Word.App.ActiveDocument
            Dim oMerge As MailMerge = oDoc.MailMerge
            Dim nCnt As Integer = 0
            Dim intMergeFile As Integer = 0
            ' The package is expected unpacked in a folder named by two underscores plus the
            ' document name, e.g. doc.docx is read from __doc.docx\word\document.xml under the
            ' current study folder.
            Dim sPath As String = IO.Path.Combine(StudyCurrentFolderPath, "__" & oDoc1.Name)
            If sPath.Length > 0 Then
                oXDoc.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(sPath, "word\document.xml")))
                ' First pass covers paragraphs directly in the body: a field code run with
                ' MERGEFIELD 氏名, quoted or not, arms the flag, and the next text run containing 様
                ' counts one and disarms it.
                Dim oPA As Xml.XmlNodeList = oXDoc.SelectNodes("//w:document/w:body/w:p", oNsmgr)
                For Each ota As Xml.XmlNode In oPA
                    Dim olRun As Xml.XmlNodeList = ota.SelectNodes("w:r", oNsmgr)
                    For Each oRun As Xml.XmlNode In olRun
                        If Not oRun.Item("w:instrText") Is Nothing AndAlso oRun.Item("w:instrText").InnerText.Trim.Length > 0 Then
                            If clsOfficeQuest.IsInnerStr(oRun.Item("w:instrText").InnerText.Trim, "MERGEFIELD 氏名") OrElse clsOfficeQuest.IsInnerStr(oRun.Item("w:instrText").InnerText.Trim, "MERGEFIELD ""氏名""") Then
                                intMergeFile = 1
                            End If
                        End If
                        If Not oRun.Item("w:t") Is Nothing AndAlso oRun.Item("w:t").InnerText.Trim.Length > 0 Then
                            ' Repeated fields before one 様 still count once, and 様 with no field
                            ' before it counts nothing; two fields each followed by 様 leave nCnt
                            ' at 2.
                            If clsOfficeQuest.IsInnerStr(oRun.Item("w:t").InnerText, "様") And intMergeFile = 1 Then
                                nCnt += 1
                                intMergeFile = 0
                            End If
                        End If
                    Next oRun
                Next ota

                ' Second pass does the same for paragraphs in cells of tables directly in the
                ' body; the flag is not reset between passes, so a field at the end of the body
                ' can pair with 様 in a table.
                Dim oPA1 As Xml.XmlNodeList = oXDoc.SelectNodes("//w:document/w:body/w:tbl/w:tr/w:tc/w:p", oNsmgr)
                For Each ota As Xml.XmlNode In oPA1
                    Dim olRun As Xml.XmlNodeList = ota.SelectNodes("w:r", oNsmgr)
                    For Each oRun As Xml.XmlNode In olRun
                        If Not oRun.Item("w:instrText") Is Nothing AndAlso oRun.Item("w:instrText").InnerText.Trim.Length > 0 Then
                            If clsOfficeQuest.IsInnerStr(oRun.Item("w:instrText").InnerText.Trim, "MERGEFIELD 氏名") OrElse clsOfficeQuest.IsInnerStr(oRun.Item("w:instrText").InnerText.Trim, "MERGEFIELD ""氏名""") Then
                                intMergeFile = 1
                            End If
                        End If
                        If Not oRun.Item("w:t") Is Nothing AndAlso oRun.Item("w:t").InnerText.Trim.Length > 0 Then
                            If clsOfficeQuest.IsInnerStr(oRun.Item("w:t").InnerText, "様") And intMergeFile = 1 Then
                                nCnt += 1
                                intMergeFile = 0
                            End If
                        End If
                    Next oRun
                Next ota
                ' Exactly 2 is required; e.g. three matched pairs give nCnt 3 and fail.
                objRes.AddResult(nCnt = 2)
            Else
                Return False
            End If

            oDoc1.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            ' Any failure, such as a missing unpacked file, records a wrong answer instead of
            ' throwing.
            objRes.AddResult(False)
        End Try
        logger.Info("QE02")

        Return objRes.IsRight
    End Function


End Class
