' Handles the custom theme-colors file "英語学習配色.xml" for this Word task and grades the document's
' theme colors. After a task during the exam, AfterProject moves the file from Word's theme colors
' folder into the history backup folder and deletes any copy in the Result folder; at exam end it
' changes nothing. AfterClose deletes the file from the theme colors folder and from the backup,
' for quest numbers 6 to 9, when the review condition holds. Mark reads the document's flat Open
' XML and checks the accent 1 color. It also requires a .xml file named after the scheme in the
' theme colors folder.
Imports Microsoft.Office.Interop

Public Class Q1_07
    Inherits Q1_Pj2Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ107")

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub AfterProject(ByVal isTask As Boolean)
        Dim resFolderPath As String = ""
        Dim saveFolderPath As String = ""
        Dim ansFolderPath As String = ""

        ' Non-task projects return before anything else, including closing Office. There is no Try
        ' in this method, so file errors reach the caller.
        If isTask = False Then
            Return
        End If

        saveFolderPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim saveSharedFolder As String = clsMosBase.GetResourcesFolderPath(1)
        resFolderPath = clsMosBase.GetHistoyFolderPath()
        resFolderPath = IO.Path.Combine(resFolderPath, "backup")

        Dim thColorsFullName As String = "英語学習配色.xml"
        Dim thColorsFullPath As String = IO.Path.Combine(clsMos.GetDocumentThemesThemeColorsPath(clsCommon.IsStoreOffice), thColorsFullName)
        Dim thColorsResFullPath As String = IO.Path.Combine(resFolderPath, thColorsFullName)
        Dim exam As fomExam = My.Forms.fomExam

        _App.CloseOffice(False)
        ' The copy comes before the delete, so the backup exists before the original is removed.
        ' The Result copy is deleted even when no theme colors file was present.
        If exam.ExamEnd = False Then
            If IO.File.Exists(thColorsFullPath) Then
                clsCommon.CopyFile(thColorsFullPath, thColorsResFullPath)
                If IO.File.Exists(thColorsFullPath) = True Then
                    clsCommon.DeleteFile(thColorsFullPath, 0)
                End If
            End If

            ansFolderPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
            Dim thColorsAnsFullPath As String = IO.Path.Combine(ansFolderPath, thColorsFullName)
            If IO.File.Exists(thColorsAnsFullPath) Then
                IO.File.Delete(thColorsAnsFullPath)
            End If
        End If
    End Sub
    Public Overrides Sub AfterClose()
        Dim saveFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim saveSharedFolder As String = clsMosBase.GetResourcesFolderPath(1)
        Dim backupFolderPath As String = clsMosBase.GetHistoyFolderPath()
        backupFolderPath = IO.Path.Combine(backupFolderPath, "backup")

        Try
            MyBase.AfterClose()
            '更新確認
            If _ExamQuest.QuestNo >= 6 AndAlso _ExamQuest.QuestNo <= 9 Then
                ' Only quest numbers 6 to 9 clean up, and then only when not in review, in Project
                ' review mode, or for quest 7 itself. The file is then deleted from both the theme
                ' colors folder and the backup.
                If _IsReview = False OrElse
                   fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse
                   _ExamQuest.QuestNo = 7 Then
                    Dim thColorsFullName As String = "英語学習配色.xml"
                    Dim thColorsFullPath As String = IO.Path.Combine(clsMos.GetDocumentThemesThemeColorsPath(clsCommon.IsStoreOffice), thColorsFullName)
                    Dim thColorsResFullPath As String = IO.Path.Combine(backupFolderPath, thColorsFullName)
                    If IO.File.Exists(thColorsFullPath) Then
                        IO.File.Delete(thColorsFullPath)
                    End If
                    If IO.File.Exists(thColorsResFullPath) Then
                        IO.File.Delete(thColorsResFullPath)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    Protected Overrides Function Mark() As Boolean
        Dim tkResult As clsResult = New clsResult
        logger.Info("QE01")

        Try
            Dim wdDoc As Word.Document = _Word.App.ActiveDocument
            Dim thColorsDoc As New Xml.XmlDocument()
            Dim NameTable As System.Xml.XmlNameTable = thColorsDoc.NameTable
            Dim NsMgr As New System.Xml.XmlNamespaceManager(NameTable)
            clsXml.AddNamespace(NsMgr)
            ' WordOpenXML returns the whole document package, theme part included, as one XML
            ' string. The "a" prefix used below works only if clsXml.AddNamespace has registered
            ' it on NsMgr.
            thColorsDoc.LoadXml(_Word.App.ActiveDocument.WordOpenXML)
            ' The leading // makes the second lookup start from the document root, so it returns
            ' the first a:clrScheme anywhere in the package. If there is no a:theme, the first
            ' lookup yields Nothing and the chained call throws, which the Catch records as a
            ' failure.
            Dim thColorsNode As Xml.XmlNode = thColorsDoc.SelectSingleNode("//a:theme", NsMgr).SelectSingleNode("//a:clrScheme", NsMgr)
            Dim accent1Node As Xml.XmlNode = thColorsNode.SelectSingleNode("a:accent1/a:srgbClr", NsMgr)

            ' Only an srgbClr child counts; an accent 1 defined any other way leaves the node as
            ' Nothing and fails the color check.
            If Not IsNothing(accent1Node) Then
                tkResult.AddResult(clsOfficeQuest.BeginWith(accent1Node.Attributes("val").Value, "7030A0"))
            Else
                tkResult.AddResult(False)
            End If

            Dim themColorsName As String = thColorsNode.Attributes("name").Value
            Dim themColorsFilePath As String = IO.Path.Combine(clsMos.GetDocumentThemesThemeColorsPath(clsCommon.IsStoreOffice), themColorsName & ".xml")
            ' The scheme name must be "英語学習配色" or match the regex; for example, "ユーザー定義 2" becomes
            ' "ユーザー定義 2.xml" and matches. In both cases a file named after the scheme must exist
            ' in the theme colors folder, and any other name fails.
            If themColorsName = "英語学習配色" Then
                tkResult.AddResult(IO.File.Exists(themColorsFilePath))
            ElseIf Text.RegularExpressions.Regex.IsMatch(themColorsName & ".xml", "ユーザー定義 [0-9]+.xml") Then
                tkResult.AddResult(IO.File.Exists(themColorsFilePath))
            Else
                tkResult.AddResult(False)
            End If

            wdDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            tkResult.AddResult(False)

        End Try
        logger.Info("QE02")
        Return tkResult.IsRight
    End Function
End Class
