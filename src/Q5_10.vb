' Handles a question about a custom theme colour scheme. After a task, AfterProject closes Office;
' while the exam is running it backs up the scheme XML from the Theme Colors folder to
' history\backup, and it then deletes the live file either way. AfterClose deletes both copies
' without any review-mode condition. Mark reads the active document's flat Open XML and records
' two results: the accent3 colour of its theme, and whether the scheme the theme names exists as a
' file.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Vbe.Interop

Public Class Q5_10
    Inherits Q5_Pj4Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ510")

    Public Overrides Sub AfterProject(isTask As Boolean)
        If isTask Then
            Dim sStudyDocumentsFilderPath As String = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                clsMos._StudyDocumentsFolderName,
                clsMos._StudyFolderName)
            Dim historyFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")

            Dim backupFileName As String = "登録フォーム配色.xml"
            Dim backupFilePath As String = Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Colors", backupFileName)
            Dim copiedFileName As String = "登録フォーム配色.xml"
            Dim copiedFilePath As String = Path.Combine(historyFolderPath, copiedFileName)

            Dim exam = fomExam
            ' Office is closed before the scheme file is copied or deleted.
            _App.CloseOffice(False)

            ' The backup is made only while the exam is running; the live file is removed either
            ' way.
            If exam.ExamEnd = False Then
                If Directory.Exists(historyFolderPath) = False Then
                    Directory.CreateDirectory(historyFolderPath)
                End If
                If File.Exists(backupFilePath) Then
                    clsCommon.CopyFile(backupFilePath, copiedFilePath)
                End If
            End If
            If File.Exists(backupFilePath) Then
                clsCommon.DeleteFile(backupFilePath, 0)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unlike the cleanup in the other questions, this runs on every close, whatever the review
    ''' mode.
    ''' </summary>
    Public Overrides Sub AfterClose()
        Dim historyFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")

        Dim backupFileName As String = "登録フォーム配色.xml"
        Dim backupFilePath As String = Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Colors", backupFileName)

        If File.Exists(backupFilePath) Then
            clsCommon.DeleteFile(backupFilePath, 0)
        End If

        If File.Exists(Path.Combine(historyFolderPath, backupFileName)) Then
            clsCommon.DeleteFile(Path.Combine(historyFolderPath, backupFileName), 0)
        End If
    End Sub

    Protected Overrides Function Mark() As Boolean
        'QE01 = {0}
        Dim ret As New clsResult()

        logger.Info("QE01")

        Try
            Dim activeDoc As Document = _Word.App.ActiveDocument

            Dim xdoc As New XmlDocument
            Dim nt As XmlNameTable = xdoc.NameTable
            Dim nsmgr As New XmlNamespaceManager(nt)
            clsXml.AddNamespace(nsmgr)

            ' WordOpenXML returns the whole document as a single package XML string, so no saved
            ' file is needed.
            xdoc.LoadXml(_Word.App.ActiveDocument.WordOpenXML)

            ' The //a:clrScheme search runs over the whole document; the a:theme lookup before it
            ' only has to succeed, and a document without a theme throws and is caught.
            Dim node As XmlNode = xdoc.SelectSingleNode("//a:theme", nsmgr).SelectSingleNode("//a:clrScheme", nsmgr)
            Dim chk As XmlNode = node.SelectSingleNode("a:accent3/a:srgbClr", nsmgr)

            ' An accent3 given as anything other than an sRGB colour, such as a system colour,
            ' fails this result; otherwise its val is checked against 327D64 by BeginWith.
            If Not IsNothing(chk) Then
                ret.AddResult(clsOfficeQuest.BeginWith(chk.Attributes("val").Value, "327D64"))
            Else
                ret.AddResult(False)
            End If

            ' The scheme's name attribute selects the file looked up in the Theme Colors folder;
            ' for example, a scheme named Foo would need Foo.xml there.
            Dim themeName As String = node.Attributes("name").Value
            Dim colorSchemeFilePath As String = Path.Combine(clsMos.GetDocumentThemesThemeColorsPath(clsCommon.IsStoreOffice), themeName & ".xml")

            ' The expected scheme name, or any name matching the numbered user-defined pattern,
            ' passes only when its file exists; any other name fails outright.
            If themeName = "登録フォーム配色" Then
                ret.AddResult(File.Exists(colorSchemeFilePath))

            ElseIf Regex.IsMatch(themeName & ".xml", "ユーザー定義 [0-9]+.xml") Then
                ret.AddResult(File.Exists(colorSchemeFilePath))

            Else
                ret.AddResult(False)
            End If

            ' The undo history is cleared after both checks.
            activeDoc.UndoClear()

        Catch ex As Exception
            logger.Warn("QE03")
            ' An error anywhere above adds one false, so fewer than two results may be recorded.
            ret.AddResult(False)
        End Try

        'QE02 = {0}
        logger.Info("QE02")
        Return ret.IsRight
    End Function
End Class
