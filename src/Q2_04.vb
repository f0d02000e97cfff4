' Supports a macro exercise on a practice .docm. For a task, BeforeProject copies the original
' from resource folder 2 into the desktop study folder, and AfterProject and AfterClose delete
' that copy again. Mark reads word\vbaData.xml from a folder named "__" plus the document name
' under StudyCurrentFolderPath. It then looks for two macro names in the macro list, and each name
' gives one result.
Imports System.IO
Imports System.Xml
Imports log4net
Imports Word = Microsoft.Office.Interop.Word
Public Class Q2_04 : Inherits Q2_Pj1Base
    ''' <summary>
    ''' Logger named LQ204. BeforeProject logs full exception text and Mark logs its QE codes.
    ''' </summary>
    Dim logger As ILog = LogManager.GetLogger("LQ204")

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Called before opening a project
    ''' </summary>
    ''' <param name="isTask">Task or Project</param>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            'Base Call
            MyBase.BeforeProject(isTask)

            ' Only a task goes on to copy the practice document.
            If isTask = False Then Return

            'Base Call
            MyBase.BeforeProject(isTask)

            Dim examFilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim backupFolder As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            Dim folderPath As String = clsMosBase.GetResourcesFolderPath(2)

            Dim form As fomExam = My.Forms.fomExam
            Dim fileName As String
            Dim sourcePath As String
            Dim destPath As String

            fileName = "移住案内原本.docm"
            backupFolder = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            sourcePath = Path.Combine(folderPath, fileName)
            destPath = Path.Combine(examFilePath, fileName)
            ' The file is copied from resource set 2 to the study folder under the same name, and
            ' the two cleanup methods delete it from there.
            clsCommon.CopyFile(sourcePath, destPath)

        Catch ex As Exception
            logger.Error(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Called after saving a Project
    ''' </summary>
    ''' <param name="isTask">Task or Project</param>
    Public Overrides Sub AfterProject(isTask As Boolean)
        ' Office is closed first so Word no longer has the .docm open when it is deleted.
        _App.CloseOffice(False)

        'Base Call
        Try
            ' Exceptions in this method are discarded without logging.
            MyBase.AfterProject(isTask)

            Dim form As fomExam = My.Forms.fomExam
            Dim studyFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim backupFolder As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            Dim studyOutputFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

            Dim sourceFile As String
            Dim fileName As String

            fileName = "移住案内原本.docm"
            sourceFile = Path.Combine(studyFolder, fileName)

            ' Removes the practice copy placed by BeforeProject.
            If (File.Exists(sourceFile)) = True Then
                clsCommon.DeleteFile(sourceFile, 0)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Called after closing a project
    ''' </summary>
    Public Overrides Sub AfterClose()
        'Base Call
        Try
            MyBase.AfterClose()

            Dim studyFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim sourceFile As String

            ' Office is closed again before the delete. Any failure here is swallowed, which
            ' leaves the file in place.
            _App.CloseOffice(False)

            Dim fileName = "移住案内原本.docm"
            sourceFile = Path.Combine(studyFolder, fileName)

            If (File.Exists(sourceFile)) Then
                clsCommon.DeleteFile(sourceFile, 0)
            End If

        Catch ex As Exception
        End Try

    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim objResult As New clsResult
        Dim xmlFolderPath As String = ""

        logger.Info("QE01")

        Try
            Dim app As Word.Application = _Word.App
            Dim doc As Word.Document = app.ActiveDocument
            Dim count As Integer = doc.Paragraphs.Count
            Dim wordIsValid As Boolean = False
            Dim normalIsValid As Boolean = False

            Dim xmlDocument As New XmlDocument()
            Dim xmlNodetable As XmlNameTable = xmlDocument.NameTable
            Dim xmlnsManager As New XmlNamespaceManager(xmlNodetable)

            clsXml.AddNamespace(xmlnsManager)
            ' The folder is expected to hold the document's unpacked parts. For example, a
            ' document named 移住案内原本.docm gives the folder "__移住案内原本.docm".
            xmlFolderPath = Path.Combine(StudyCurrentFolderPath, "__" & doc.Name)

            If xmlFolderPath.Length > 0 Then
                ' Registers the wne prefix that the XPath below uses.
                xmlnsManager.AddNamespace("wne", "http://schemas.microsoft.com/office/word/2006/wordml")
                ' If vbaData.xml does not exist, ReadAllText throws and the catch adds a single
                ' False result.
                xmlDocument.LoadXml(My.Computer.FileSystem.ReadAllText(Path.Combine(xmlFolderPath, "word\vbaData.xml")))
                If xmlFolderPath.Length > 0 Then
                    ' Each wne:mcd entry names a macro in its wne:macroName attribute. One name
                    ' sets wordIsValid and the other sets normalIsValid. Their order does not
                    ' matter, and a repeated name just sets the flag again. An entry without that
                    ' attribute throws, which sends control to the catch.
                    Dim nodes As XmlNodeList = xmlDocument.SelectNodes("//wne:mcds/wne:mcd", xmlnsManager)

                    For Each node As XmlNode In nodes
                        Dim macroName As String = node.Attributes("wne:macroName").Value
                        If macroName = "PROJECT.NEWMACROS.文字入力フォーム" Then
                            wordIsValid = True
                        ElseIf macroName = "PROJECT.NEWMACROS.強調" Then
                            normalIsValid = True
                        End If
                    Next
                End If
            Else
                Return False
            End If
            ' The two flags are added as separate results, so each macro is judged on its own.
            objResult.AddResult(wordIsValid)
            objResult.AddResult(normalIsValid)
        Catch ex As Exception
            ' Any failure while reading or querying the XML adds one False result.
            logger.Warn("QE03")
            objResult.AddResult(False)
        End Try
        logger.Info("QE02")
        Return objResult.IsRight
    End Function

End Class
