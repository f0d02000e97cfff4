' Grades a mail-merge question in Word. BeforeProject attaches the roster workbook with a
' whole-sheet query, and AfterProject closes Office and deletes the study-folder roster, both only
' for tasks. Mark checks that the attached source is the expected roster (the Result copy after
' the exam outside review, otherwise the study copy). It also checks that the query selects the
' whole sheet, and that the document body has the expected merge field followed by the expected
' text. It gets this by unpacking the document's XML.
Imports log4net

Imports MOS365.clsMos
Imports Microsoft.Office.Interop.Word
Imports System.IO

Public Class Q3_08
    Inherits Q3_Pj3Base

    Private logger As ILog = LogManager.GetLogger("LQ308")


    Public Overrides Sub BeforeProject(ByVal isTask As Boolean)

        MyBase.BeforeProject(isTask)

        If isTask Then

            ' Any failure while attaching is swallowed, leaving the document without a source;
            ' Mark then fails the source checks.
            Try
                Dim doc As Document = _Word.App.ActiveDocument

                With doc.MailMerge
                    .OpenDataSource(IO.Path.Combine(StudyCurrentFolderPath, "森のみどり会名簿.xlsx"), SqlStatement:="SELECT * FROM [名簿$]")
                End With
            Catch ex As Exception

            End Try

        End If
    End Sub


    Public Overrides Sub AfterProject(ByVal isTask As Boolean)

        If isTask Then
            Dim dataFile As String = System.IO.Path.Combine(System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName), "森のみどり会名簿.xlsx")

            Dim mainForm As fomExam = fomExam

            ' Word is closed before the delete so the workbook is no longer held open.
            _App.CloseOffice(False)

            If System.IO.File.Exists(dataFile) Then
                clsCommon.DeleteFile(dataFile, 0)
            End If


        End If

    End Sub


    Protected Overrides Function Mark() As Boolean

        Dim filePath As String = ""
        Dim backfilePath As String = ""

        logger.Info("QE01")

        Dim ret As New clsResult()

        Try
            Dim doc As Document = _Word.App.ActiveDocument
            Dim mail As MailMerge = doc.MailMerge


            Dim wordXml As New Xml.XmlDocument
            Dim nt As Xml.XmlNameTable = wordXml.NameTable
            Dim ns As New Xml.XmlNamespaceManager(nt)
            clsXml.AddNamespace(ns)

            Dim doc1 As Document = _Word.App.ActiveDocument
            Dim strTestFile As String = ""
            Dim strDataFileName As String = "森のみどり会名簿.xlsx"
            Dim mainForm As fomExam = fomExam
            Dim backPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
            Dim resultFolderPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, "Result")

            If mainForm.ExamEnd = True AndAlso _IsReview = False Then
                strTestFile = System.IO.Path.Combine(resultFolderPath, strDataFileName)
            Else
                strTestFile = System.IO.Path.Combine(backPath, strDataFileName)
            End If

            ' A missing roster records a single False and skips the other checks; filePath is
            ' still empty when the Finally block runs.
            If IO.File.Exists(strTestFile) = False Then
                ret.AddResult(False)
                GoTo ExitMark
            End If
            Dim findString As Boolean = False
            Dim record As Integer = 0

            ret.AddResult(clsOfficeQuest.CompPathName(mail.DataSource.Name, strTestFile))
            ' Both ends are trimmed, and the sheet name may be wrapped in square brackets or
            ' backticks; any other spelling fails.
            ret.AddResult(RTrim(LTrim(mail.DataSource.QueryString)) = "SELECT * FROM [名簿$]" OrElse RTrim(LTrim(mail.DataSource.QueryString)) = "SELECT * FROM `名簿$`")

            Dim NowListRecord As Integer = mail.DataSource.ActiveRecord
            mail.DataSource.ActiveRecord = WdMailMergeActiveRecord.wdLastRecord
            Dim TotalListRecord As Integer = mail.DataSource.ActiveRecord
            ' The document is written out to a folder whose word\document.xml is read below; that
            ' path and the "__" backup name are handed to DeleteWordXML in Finally.
            Dim wordPath As String = clsWordQuest.WriteWordXML(System.IO.Path.Combine(StudyCurrentFolderPath, doc1.Name))
            filePath = wordPath
            backfilePath = System.IO.Path.Combine(StudyCurrentFolderPath, "__" & doc1.Name)

            wordXml.LoadXml(My.Computer.FileSystem.ReadAllText(System.IO.Path.Combine(wordPath, "word\document.xml")))
            ' Only paragraphs directly under the body are scanned, so fields inside tables are not
            ' seen.
            Dim nls As Xml.XmlNodeList = wordXml.SelectNodes("//w:document/w:body/w:p", ns)

            Dim i As Integer = 0
            ' i becomes 1 once any run's field code contains the expected MERGEFIELD (quoted or
            ' not) and is never reset. Expected text in any later run then passes, even in a later
            ' paragraph: field in paragraph 1, text in paragraph 3 gives True. Text before the
            ' field does not count.
            For Each nd As Xml.XmlNode In nls
                Dim nls1 As Xml.XmlNodeList = nd.SelectNodes("w:r", ns)
                For Each n1 As Xml.XmlNode In nls1
                    If Not n1.Item("w:instrText") Is Nothing Then
                        If n1.Item("w:instrText").InnerText.Trim.Length > 0 Then
                            If clsOfficeQuest.IsInnerStr(n1.Item("w:instrText").InnerText.Trim, "MERGEFIELD 氏名") OrElse clsOfficeQuest.IsInnerStr(n1.Item("w:instrText").InnerText.Trim, "MERGEFIELD ""氏名""") Then
                                i = 1
                            End If
                        End If
                    End If
                    If Not n1.Item("w:t") Is Nothing Then
                        If n1.Item("w:t").InnerText.Trim.Length > 0 Then
                            If clsOfficeQuest.IsInnerStr(n1.Item("w:t").InnerText, "様") And i = 1 Then
                                findString = True
                            End If
                        End If
                    End If
                Next
            Next
            ret.AddResult(findString)

            mail.DataSource.ActiveRecord = NowListRecord

            ' Undo history is cleared so the record changes made while grading cannot be undone
            ' into the document.
            doc.UndoClear()
        Catch ex As Exception
            ' Any exception adds one False result, on top of those already added.
            logger.Warn("QE03")
            ret.AddResult(False)
        Finally
            clsWordQuest.DeleteWordXML(filePath, backfilePath)
        End Try

ExitMark:

        logger.Info("QE02")

        Return ret.IsRight

    End Function

End Class
