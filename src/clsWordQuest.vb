Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32
Imports System.Xml
Imports System.Text

Public MustInherit Class clsWordQuest
    Inherits clsOfficeQuest

    Private _EscRuler As Object
    Private _EscAutosaveInterval As Object
    Private _EscShowAllFormatting As Object
    Private _EscShowHiddenText As Object
    Private _EscPrintBackgrounds As Boolean
    Private _EscExpandHeadings As Object
    Private _ZoomPercentage As Integer
    Private _EscSQLSecurityCheck As Object
    Private _EscFormattedPage As Object
    Private _EscLine As Object
    Private _EscColumn As Object
    Private _EscVerticalPos As Object
    Private _EscSection As Object
    Private _EscPageNumber As Object
    Private _TmpInternetExplorerTypedUrls As clsOfficeQuest.InternetExplorerTypedURLs = New clsOfficeQuest.InternetExplorerTypedURLs()
    Private _MacroRegValues As clsWordQuest.MacroRegValues = New clsWordQuest.MacroRegValues()
    Private _EscapeListGal As clsOfficeQuest.EscapeFile = New clsOfficeQuest.EscapeFile()
    Private _EscapeSourcesXml As clsOfficeQuest.EscapeFile = New clsOfficeQuest.EscapeFile()
    Private _EscapeAutoCorrect As clsOfficeQuest.EscapeFile = New clsOfficeQuest.EscapeFile()
    Private _EscapeTemplateNormalDotm As clsOfficeQuest.EscapeFile = New clsOfficeQuest.EscapeFile()
    Private _EscapeBuildingBlocks As Dictionary(Of String, clsOfficeQuest.EscapeFile) = New Dictionary(Of String, clsOfficeQuest.EscapeFile)
    Private _EscapeThemeColors As Dictionary(Of String, clsOfficeQuest.EscapeFile) = New Dictionary(Of String, clsOfficeQuest.EscapeFile)
    Private _EscapeThemeFonts As Dictionary(Of String, clsOfficeQuest.EscapeFile) = New Dictionary(Of String, clsOfficeQuest.EscapeFile)
    Private _EscapeQuickStyles As Dictionary(Of String, clsOfficeQuest.EscapeFile) = New Dictionary(Of String, clsOfficeQuest.EscapeFile)
    Private _EscapeMoveFromTextColor As Microsoft.Office.Interop.Word.WdColorIndex
    Private _EscapeMoveToTextColor As Microsoft.Office.Interop.Word.WdColorIndex
    Private _EscapeRevisionsBalloonShowConnectingLines As Boolean
    Private _EscapeRevisionsBalloonSide As Microsoft.Office.Interop.Word.WdRevisionsBalloonMargin
    Private _EscapeTrackFormatting As Boolean
    Private _EscapeRevisedPropertiesMark As Microsoft.Office.Interop.Word.WdRevisedPropertiesMark
    Private _EscapeRevisedPropertiesColor As Microsoft.Office.Interop.Word.WdColorIndex
    Private _EscapeInsertedTextMark As Microsoft.Office.Interop.Word.WdInsertedTextMark
    Private _EscapeInsertedTextColor As Microsoft.Office.Interop.Word.WdColorIndex
    Private _EscapeDeletedTextMark As Microsoft.Office.Interop.Word.WdDeletedTextMark
    Private _EscapeDeletedTextColor As Microsoft.Office.Interop.Word.WdColorIndex
    Private _EscapeTrackMoves As Boolean
    Private _EscapeMarkupMode As Microsoft.Office.Interop.Word.WdRevisionsMode
    Private _EscapeRevisionsMarkup As Microsoft.Office.Interop.Word.WdRevisionsMarkup
    Private _EscapeRevisionsView As Microsoft.Office.Interop.Word.WdRevisionsView
    Private _EscapeShowFieldCodes As Boolean
    ''' <summary>
    ''' MacroRegValues uses the same file, and BeforeClose builds the same path, so all saved Word
    ''' settings share one userSettings.xml.
    ''' </summary>
    Private Shared _FilePath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "userSettings.xml")

    Protected ReadOnly Property _Word As clsWordWindow
        Get
            Return CType(_App, clsWordWindow)
        End Get
    End Property

    Protected Sub New()

    End Sub

    Public Overrides Sub Save()
        Try
            ' A failed save of the active document is ignored so that MyBase.Save still runs.
            _Word.App.ActiveDocument.Save()
        Catch ex As Exception

        End Try
        MyBase.Save()
    End Sub

    Public Overrides Sub SetMark(isTimeOut As Boolean)
        MyBase.SetMark(isTimeOut)
    End Sub

    ''' <summary>
    ''' ファイルオープン前処理
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        ' Fixed option values are written before MyBase.BeforeOpen runs. Of the status-bar items
        ' set here, only PageNumber is turned on.
        clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "ShowHiddenText", 0, RegistryValueKind.DWord)
        clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "SQLSecurityCheck", 0, RegistryValueKind.DWord)
        clsCommon.SetRegValue(clsMos.OfficeStatusBarKey, "FormattedPage", 0, RegistryValueKind.DWord)
        clsCommon.SetRegValue(clsMos.OfficeStatusBarKey, "Line", 0, RegistryValueKind.DWord)
        clsCommon.SetRegValue(clsMos.OfficeStatusBarKey, "Column", 0, RegistryValueKind.DWord)
        clsCommon.SetRegValue(clsMos.OfficeStatusBarKey, "VerticalPos", 0, RegistryValueKind.DWord)
        clsCommon.SetRegValue(clsMos.OfficeStatusBarKey, "Section", 0, RegistryValueKind.DWord)
        clsCommon.SetRegValue(clsMos.OfficeStatusBarKey, "PageNumber", 1, RegistryValueKind.DWord)
        clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "ExpandHeadings", 0, RegistryValueKind.DWord)

        MyBase.BeforeOpen(isRestore)
    End Sub

    ''' <summary>
    ''' ファイルクローズ前処理
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Dim tmpFilePath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "userSettings.xml")

        ' With no document open, ActiveDocument and ActiveWindow cannot be used, so every restore
        ' here is skipped, including MyBase.BeforeClose.
        If _Word.App.Documents.Count <> 0 Then
            clsWordQuest.ClearFindOption(_Word.App)
            ' Every value is read back by key name from userSettings.xml, so these keys must match
            ' the names written when the settings were saved.
            _Word.App.Options.PrintBackgrounds = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "PrintBackgrounds"), Boolean)
            _Word.App.Options.MoveFromTextColor = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "MoveFromTextColor"), Microsoft.Office.Interop.Word.WdColorIndex)
            _Word.App.Options.MoveToTextColor = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "MoveToTextColor"), Microsoft.Office.Interop.Word.WdColorIndex)
            _Word.App.ActiveWindow.View.RevisionsBalloonShowConnectingLines = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "RevisionsBalloonShowConnectingLines"), Boolean)
            _Word.App.ActiveWindow.View.RevisionsBalloonSide = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "RevisionsBalloonSide"), Microsoft.Office.Interop.Word.WdRevisionsBalloonMargin)
            ' TrackFormatting and TrackMoves belong to the document, so only the active document
            ' receives the stored values.
            _Word.App.ActiveDocument.TrackFormatting = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "TrackFormatting"), Boolean)
            _Word.App.Options.RevisedPropertiesMark = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "RevisedPropertiesMark"), Microsoft.Office.Interop.Word.WdRevisedPropertiesMark)
            _Word.App.Options.RevisedPropertiesColor = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "RevisedPropertiesColor"), Microsoft.Office.Interop.Word.WdColorIndex)
            _Word.App.Options.InsertedTextMark = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "InsertedTextMark"), Microsoft.Office.Interop.Word.WdInsertedTextMark)
            _Word.App.Options.InsertedTextColor = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "InsertedTextColor"), Microsoft.Office.Interop.Word.WdColorIndex)
            _Word.App.Options.DeletedTextMark = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "DeletedTextMark"), Microsoft.Office.Interop.Word.WdDeletedTextMark)
            _Word.App.Options.DeletedTextColor = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "DeletedTextColor"), Microsoft.Office.Interop.Word.WdColorIndex)
            _Word.App.ActiveDocument.TrackMoves = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "TrackMoves"), Boolean)
            _Word.App.ActiveWindow.View.MarkupMode = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "MarkupMode"), Microsoft.Office.Interop.Word.WdRevisionsMode)
            _Word.App.ActiveWindow.View.RevisionsFilter.Markup = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "RevisionsMarkup"), Microsoft.Office.Interop.Word.WdRevisionsMarkup)
            _Word.App.ActiveWindow.View.RevisionsFilter.View = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "RevisionsView"), Microsoft.Office.Interop.Word.WdRevisionsView)

            ' Toggling only when the stored value differs leaves ShowFieldCodes at the stored
            ' value in both cases.
            Dim tmpShowFieldCodes As Boolean = _Word.App.ActiveWindow.View.ShowFieldCodes
            Dim tShowFieldCodes = CType(clsCommon.ReadUserSettingsXml(tmpFilePath, "ShowFieldCodes"), Boolean)
            If tShowFieldCodes <> tmpShowFieldCodes Then
                _Word.App.ActiveWindow.View.ShowFieldCodes = Not (_Word.App.ActiveWindow.View.ShowFieldCodes)
            End If

            _Word.App.Bibliography.BibliographyStyle = clsCommon.ReadUserSettingsXml(tmpFilePath, "BibliographyStyle")

            MyBase.BeforeClose()
        End If

    End Sub

    ''' <summary>
    ''' Word専用終了処理　ファイル復元時に前回の既読管理位置を0に設定する
    ''' </summary>
    Public Overrides Sub AfterClose()
        Dim strExamFilePath As String = ""
        ' Reviews in No or Project mode use the ExamFileNameNew name and other modes use
        ' ExamFileName. The path must equal the registry "File Path" text exactly to be found.
        If My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.No OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project Then
            strExamFilePath = System.IO.Path.Combine(StudyCurrentFolderPath, MOS365.clsMosBase.ExamFileNameNew(_ExamQuest.FileName, _ExamQuest.ExamNo, _ExamQuest.ProjectNo))
        Else
            strExamFilePath = System.IO.Path.Combine(StudyCurrentFolderPath, MOS365.clsMosBase.ExamFileName(_ExamQuest.FileName, _ExamQuest.ExamNo, _ExamQuest.QuestNo))
        End If

        Dim DocumentsKeyList As String() = MOS365.clsCommon.GetRegKeyNames(MOS365.clsMos.OfficeReadingLocationsKey)
        For Each strDocument As String In DocumentsKeyList
            ' Only subkeys named "Document ..." are compared; other subkeys are ignored.
            If strDocument.StartsWith("Document ") Then
                Dim tmpRegKeyPath As String = System.IO.Path.Combine(MOS365.clsMos.OfficeReadingLocationsKey, strDocument)
                Dim tmpValue As Object = MOS365.clsCommon.GetRegValue(tmpRegKeyPath, "File Path")
                If IsNothing(tmpValue) = False Then
                    If strExamFilePath = tmpValue.ToString Then
                        ' Setting "0 0" clears the remembered reading position. Only the first
                        ' matching entry is reset.
                        clsCommon.SetRegValue(tmpRegKeyPath, "Position", "0 0", RegistryValueKind.String)
                        Exit For
                    End If
                End If
            End If
        Next

        MyBase.AfterClose()
    End Sub

    Protected Overloads Overrides Sub _Initialise()
        MyBase._Initialise()

    End Sub

#Region "shared functions/subs"

    ''' <summary>
    ''' Resets Find and Replace so search settings do not carry over between questions. MatchFuzzy
    ''' is the one option set to True.
    ''' </summary>
    Public Shared Sub ClearFindOption(application As Microsoft.Office.Interop.Word.Application)
        With application.Selection
            .Find.IgnorePunct = False
            .Find.IgnoreSpace = False
            .Find.MatchAllWordForms = False
            .Find.MatchByte = False
            .Find.MatchCase = False
            .Find.MatchPrefix = False
            .Find.MatchSoundsLike = False
            .Find.MatchSuffix = False
            .Find.MatchWholeWord = False
            .Find.MatchWildcards = False
            .Find.MatchFuzzy = True

            .Find.ClearFormatting()
            .Find.ClearHitHighlight()
            .Find.Text = ""

            .Find.Replacement.ClearFormatting()
            .Find.Replacement.Text = ""
        End With
        ' Restores the browse target to pages.
        application.Browser.Target = Microsoft.Office.Interop.Word.WdBrowseTarget.wdBrowsePage
    End Sub

    ''' <summary>
    ''' Empty paths are skipped. The first folder has its inner files removed before the recursive
    ''' delete. Any exception gives False, and the second folder is then left in place.
    ''' </summary>
    Public Shared Function DeleteWordXML(filePath As String, strXmlFolderPath As String) As Boolean
        Try
            If filePath.Length > 0 AndAlso Directory.Exists(filePath) = True Then
                clsMosBase.DeleteInnerFiles(filePath)
                Directory.Delete(filePath, True)
            End If

            If strXmlFolderPath.Length > 0 AndAlso Directory.Exists(strXmlFolderPath) = True Then
                Directory.Delete(strXmlFolderPath, True)
            End If
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    'Wordの【検索と置換】ダイアログのプロパティを取得する
    Public Shared Function GetDialogEditFindProperty(application As Microsoft.Office.Interop.Word.Application, propertyName As String) As Object
        ' The property is read by name through late binding. An unknown name makes InvokeMember
        ' throw to the caller.
        Dim dialog As Microsoft.Office.Interop.Word.Dialog = application.Dialogs(Microsoft.Office.Interop.Word.WdWordDialog.wdDialogEditFind)
        Return dialog.GetType.InvokeMember(propertyName, BindingFlags.[Instance] Or BindingFlags.Public Or BindingFlags.GetProperty, Nothing, _
        dialog, Nothing, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' フォントの比較
    ''' </summary>
    ''' <param name="font1">フォント1</param>
    ''' <param name="font2">フォント2</param>
    Public Shared Function IsSameFont(font1 As Microsoft.Office.Interop.Word.Font, font2 As Microsoft.Office.Interop.Word.Font) As Boolean
        ' Eleven properties are compared. An exception while reading any of them adds a False
        ' result instead of propagating.
        Dim result As New clsResult()

        Try
            result.AddResult(font1.Bold = font2.Bold)
            result.AddResult(font1.Emboss = font2.Emboss)
            result.AddResult(font1.Italic = font2.Italic)
            result.AddResult(font1.Kerning = font2.Kerning)
            result.AddResult(font1.Name = font2.Name)
            result.AddResult(font1.Outline = font2.Outline)
            result.AddResult(font1.Shadow = font2.Shadow)
            result.AddResult(font1.Size = font2.Size)
            result.AddResult(font1.StrikeThrough = font2.StrikeThrough)
            result.AddResult(font1.TextColor.RGB = font2.TextColor.RGB)
            result.AddResult(font1.Underline = font2.Underline)
        Catch ex As Exception
            result.AddResult(False)
        End Try

        Return result.IsRight
    End Function

    Public Shared Function HasLink(textFrame As Microsoft.Office.Interop.Word.TextFrame) As Boolean
        Return HasNextLink(textFrame) Or HasPreviousLink(textFrame)
    End Function

    ''' <summary>
    ''' An exception while reading Next is treated as no link.
    ''' </summary>
    Public Shared Function HasNextLink(textFrame As Microsoft.Office.Interop.Word.TextFrame) As Boolean
        Dim hasLink As Boolean = False

        Try
            hasLink = Not (IsNothing(textFrame.Next))
        Catch ex As Exception
            hasLink = False
        End Try

        Return hasLink
    End Function

    ''' <summary>
    ''' An exception while reading Previous is treated as no link.
    ''' </summary>
    Public Shared Function HasPreviousLink(textFrame As Microsoft.Office.Interop.Word.TextFrame) As Boolean
        Dim hasLink As Boolean = False

        Try
            hasLink = Not (IsNothing(textFrame.Previous))
        Catch ex As Exception
            hasLink = False
        End Try

        Return hasLink
    End Function

    ''' <summary>
    ''' ページ番号を取得する
    ''' </summary>
    Public Shared Function GetPageNumber(activeRange As Microsoft.Office.Interop.Word.Range) As Integer
        ' Gives the page of the range's active end.
        GetPageNumber = activeRange.Information(Microsoft.Office.Interop.Word.WdInformation.wdActiveEndPageNumber)
    End Function

    ''' <summary>
    ''' Follows the numbering chain: numId to abstractNumId, then through a w:numStyleLink style to
    ''' its own numId if one is present, then to the picture-bullet id of the given level, and
    ''' finally to its o:title. Returns "" as soon as any link is missing.
    ''' </summary>
    Public Shared Function getBulletImagedataTitle(numId As String, indentLevel As String, paragraphWordOpenXML As XmlDocument, xnsm As XmlNamespaceManager) As String
        Dim abstractNumId As String = ""
        Dim bulletNumPicBulletId As String = ""

        If numId <> "" Then
            ' numId and indentLevel sit inside single-quoted XPath literals, so they must not
            ' contain an apostrophe. xnsm must map the pkg, w, v and o prefixes.
            Dim abstractNumIdNode As XmlNode = paragraphWordOpenXML.SelectSingleNode("//pkg:xmlData/w:numbering/w:num[@w:numId='" & numId & "']/w:abstractNumId", xnsm)
            If IsNothing(abstractNumIdNode) = False Then
                abstractNumId = abstractNumIdNode.Attributes.Item("w:val").Value
            End If
        End If

        If abstractNumId <> "" Then
            Dim numStyleLinkNode As XmlNode = paragraphWordOpenXML.SelectSingleNode("//pkg:xmlData/w:numbering/w:abstractNum[@w:abstractNumId='" & abstractNumId & "']/w:numStyleLink", xnsm)
            If IsNothing(numStyleLinkNode) = False Then
                Dim numIdNode As XmlNode = paragraphWordOpenXML.SelectSingleNode("//pkg:xmlData/w:styles/w:style[@w:styleId='" & numStyleLinkNode.Attributes.Item("w:val").Value & "']/w:pPr/w:numPr/w:numId", xnsm)
                If IsNothing(numIdNode) = False Then
                    ' numId is overwritten with the number of the linked style, and the abstract
                    ' list found from it replaces the first one.
                    numId = numIdNode.Attributes.Item("w:val").Value
                    If numId <> "" Then
                        Dim abstractNumIdNode As XmlNode = paragraphWordOpenXML.SelectSingleNode("//pkg:xmlData/w:numbering/w:num[@w:numId='" & numId & "']/w:abstractNumId", xnsm)
                        If IsNothing(abstractNumIdNode) = False Then
                            abstractNumId = abstractNumIdNode.Attributes.Item("w:val").Value
                        End If
                    End If
                End If
            End If
        End If

        If abstractNumId <> "" Then
            Dim lvlPicBulletIdNode As XmlNode = paragraphWordOpenXML.SelectSingleNode("//pkg:xmlData/w:numbering/w:abstractNum[@w:abstractNumId='" & abstractNumId & "']/w:lvl[@w:ilvl='" & indentLevel & "']/w:lvlPicBulletId", xnsm)
            If IsNothing(lvlPicBulletIdNode) = False Then
                bulletNumPicBulletId = lvlPicBulletIdNode.Attributes.Item("w:val").Value
            End If
        End If

        Dim BulletNumBulletName As String = ""
        If bulletNumPicBulletId <> "" Then
            Dim imageTitleNode As XmlNode = paragraphWordOpenXML.SelectSingleNode("//pkg:xmlData/w:numbering/w:numPicBullet[@w:numPicBulletId='" & bulletNumPicBulletId & "']/w:pict/v:shape/v:imagedata", xnsm)
            If IsNothing(imageTitleNode) = False Then
                BulletNumBulletName = imageTitleNode.Attributes.Item("o:title").Value
            End If
        End If
        Return BulletNumBulletName
    End Function

    ''' <summary>
    ''' Example: examNo 3 and questNo 7 give BaseDirectory\data\3\examfile\3-07. The question number
    ''' is padded to two digits; the exam number is not.
    ''' </summary>
    Public Shared Function GetExamFileDirectory(examNo As Short, questNo As Short) As String
        Return System.IO.Path.Combine(
            System.AppDomain.CurrentDomain.BaseDirectory,
            "data",
            examNo,
            "examfile",
            String.Format("{0:0}-{1:00}", examNo, questNo)
        )
    End Function

    Public Shared Function GetListGalFileName() As String
        GetListGalFileName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Word", "ListGal.dat")
    End Function

    Public Shared Function GetStoreListGalFileName() As String
        GetStoreListGalFileName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Packages", "Microsoft.Office.Desktop_8wekyb3d8bbwe", "LocalCache", "Roaming", "Microsoft", "Word", "ListGal.dat")
    End Function

    Public Shared Function GetSourcesxmlFileName() As String
        GetSourcesxmlFileName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Bibliography", "Sources.xml")
    End Function

    Public Shared Function GetStoreSourcesxmlFileName() As String
        GetStoreSourcesxmlFileName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Packages", "Microsoft.Office.Desktop_8wekyb3d8bbwe", "LocalCache", "Roaming", "Microsoft", "Bibliography", "Sources.xml")
    End Function

    Public Shared Function GetAutoCorrectFileName() As String
        GetAutoCorrectFileName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Office", "MSO1033.acl")
    End Function

    Public Shared Function GetTemplateNormalDotmFileName() As String
        GetTemplateNormalDotmFileName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "Normal.dotm")
    End Function

    ''' <summary>
    ''' Example: C:\d\a.dotx is copied to C:\d\__a.dotx\temp.zip and unpacked into C:\d\__a.dotx.
    ''' Returns that folder, or "" on any failure; the folder may still exist after a failure.
    ''' </summary>
    Public Shared Function WriteWordXML(filePath As String) As String
        Dim strXmlFolderPath As String = ""

        Try

            Dim strFolderPath As String = Path.GetDirectoryName(filePath)
            Dim strFileName As String = Path.GetFileName(filePath)

            strXmlFolderPath = Path.Combine(strFolderPath, "__" & strFileName)
            Dim strZipFilePath As String = Path.Combine(strXmlFolderPath, "temp.zip")
            My.Computer.FileSystem.CreateDirectory(strXmlFolderPath)
            My.Computer.FileSystem.CopyFile(filePath, strZipFilePath, True)

            ' Entry names are decoded as shift_jis. Existing files are overwritten, so an earlier
            ' leftover folder does not stop extraction.
            Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(strZipFilePath, New Ionic.Zip.ReadOptions With {.Encoding = System.Text.Encoding.GetEncoding("shift_jis")})
                zip.ExtractExistingFile = Ionic.Zip.ExtractExistingFileAction.OverwriteSilently
                zip.ExtractAll(strXmlFolderPath)
            End Using
            WriteWordXML = strXmlFolderPath
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function isInnerParts(blocksName As String, targetName As String, chkWordList As List(Of String), Optional ignoreWordList As List(Of String) = Nothing) As Boolean
        Dim strTemplateBuildingBlocks As String = ""
        Dim strTempBuildingBlocksXml As String = ""
        Try
            Dim docXml As XmlDocument = New XmlDocument
            strTempBuildingBlocksXml = WriteWordXML(System.IO.Path.Combine(MOS365.clsMos.GetDocumentBuildingBlocksFolderPath(MOS365.clsCommon.IsStoreOffice), blocksName))
            ' This is the same "__" folder that WriteWordXML builds, so the Finally block can
            ' remove it even when WriteWordXML returned "".
            strTemplateBuildingBlocks = System.IO.Path.Combine(New String() {System.IO.Path.Combine(MOS365.clsMos.GetDocumentBuildingBlocksFolderPath(MOS365.clsCommon.IsStoreOffice), "__" & blocksName)})
            If String.IsNullOrEmpty(strTempBuildingBlocksXml) Then
                Return False
            End If

            Dim strDocmentsBuildingBlocks As String = Path.Combine(New String() {strTempBuildingBlocksXml, "word", "glossary", "document.xml"})

            docXml.Load(strDocmentsBuildingBlocks)

            Dim docPartNodes As XmlNodeList = docXml.GetElementsByTagName("w:docPart")
            ' If no part has the name, targetXml is Nothing; the loop below then throws and the
            ' method returns False.
            Dim targetXml As XmlNode = Me.getTargetNode(docPartNodes, targetName)

            Dim docPartBodyXml As String = String.Empty
            For Each chileNode As XmlNode In targetXml.ChildNodes
                If chileNode.Name = "w:docPartBody" Then
                    docPartBodyXml = chileNode.InnerXml
                    Exit For
                End If
            Next
            ' Words are matched as substrings of the raw body XML, so they can also match tag or
            ' attribute text. An empty list passes this check.
            For Each chkWord As String In chkWordList
                If Not (docPartBodyXml.Contains(chkWord)) Then
                    Return False
                End If
            Next

            If ignoreWordList IsNot Nothing Then
                For Each ignoreWord As String In ignoreWordList
                    If docPartBodyXml.Contains(ignoreWord) Then
                        Return False
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            Return False
        Finally
            ' Runs on every exit path, including the early False return.
            DeleteWordXML(strTempBuildingBlocksXml, strTemplateBuildingBlocks)
        End Try
    End Function

    ''' <summary>
    ''' Returns a deep copy of the first w:docPart whose w:name w:val equals targetName exactly, or
    ''' Nothing when none matches.
    ''' </summary>
    Private Function getTargetNode(searchNodeList As XmlNodeList, targetName As String) As XmlNode
        Dim buildingBlocksNode As XmlNode = Nothing

        For Each docPartNode As XmlNode In searchNodeList
            For Each docPartChildNode As XmlNode In docPartNode.ChildNodes
                If docPartChildNode.Name = "w:docPartPr" Then
                    For Each partChildNode As XmlNode In docPartChildNode.ChildNodes
                        If partChildNode.Name = "w:name" Then
                            Dim buildingName As String = String.Empty
                            Dim buildingAttribute As XmlAttribute = partChildNode.Attributes("w:val")
                            If buildingAttribute IsNot Nothing Then
                                buildingName = buildingAttribute.InnerText
                            End If
                            If buildingName = targetName Then
                                buildingBlocksNode = docPartNode.CloneNode(True)
                                Return buildingBlocksNode
                            End If
                        End If
                    Next
                End If
            Next
        Next
        Return buildingBlocksNode
    End Function

    ''' <summary>
    ''' A zero window handle is skipped, and any exception is ignored.
    ''' </summary>
    Public Sub SendEsc()
        Try
            If _App.Hwnd = 0 Then
                ' 処理なし
            Else
                NativeMethods.VALVITIXUtilSendEsc(_App.Hwnd)
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Overrides properties/subs"

    Protected Overridable ReadOnly Property _EscapeThemesThemeColorsFileNames As String()
        Get
            Return New String() {}
        End Get
    End Property

    Protected Overridable ReadOnly Property _EscapeThemesThemeFontsFileNames As String()
        Get
            Return New String() {}
        End Get
    End Property

    Protected Overridable ReadOnly Property _EscapeQuickStylesFileNames As String()
        Get
            Return New String() {}
        End Get
    End Property

    ''' <summary>
    ''' Subclasses override these lists; only the building-blocks list has a default entry.
    ''' </summary>
    Protected Overridable ReadOnly Property _EscapeBuildingBlocksFileNames As String()
        Get
            Return New String() {"Building Blocks.dotx"}
        End Get
    End Property

#End Region

#Region "classes"

    ''' <summary>
    ''' Each subclass must set _TmpRegKeyList in its constructor before Escape or Restore is called.
    ''' </summary>
    Public MustInherit Class EscapeRegList

        Protected _TmpRegKeyList As String()
        ' レジストリリストを管理
        Private _TmpRegValueList As Dictionary(Of String, Long) = New Dictionary(Of String, Long)

        ''' <summary>
        ''' リストをクリア
        ''' </summary>
        Public Sub Clear()
            _TmpRegValueList.Clear()
        End Sub

        ''' <summary>
        ''' With isClear left True, each recorded value is deleted after it is read, so Word falls
        ''' back to its own default for the question. Absent values are not recorded. Each present
        ''' value must convert to Long.
        ''' </summary>
        Public Sub Escape(Optional ByVal isClear As Boolean = True)

            ' OfficeOptionsKey must already exist: OpenSubKey gives Nothing for a missing key, and
            ' the first GetValue then throws.
            Dim registryKey As Microsoft.Win32.RegistryKey =
                My.Computer.Registry.CurrentUser.OpenSubKey(clsMos.OfficeOptionsKey, True)
            ' A second Escape before Restore replaces the snapshot. After a clearing Escape the
            ' values are already gone, so nothing is recorded, and Restore would then delete them.
            _TmpRegValueList.Clear()
            For Each regKey As String In _TmpRegKeyList
                Dim regValue As Object = registryKey.GetValue(regKey)
                If IsNothing(regValue) = False Then
                    Dim regKeyValue As Long = CLng(regValue)
                    _TmpRegValueList.Add(regKey, regKeyValue)
                    If isClear Then
                        registryKey.DeleteValue(regKey)
                    End If
                End If
            Next regKey
            registryKey.Close()
        End Sub

        Public Sub Restore()

            Dim registryKey As Microsoft.Win32.RegistryKey =
                My.Computer.Registry.CurrentUser.OpenSubKey(clsMos.OfficeOptionsKey, True)
            Dim tmpRegValue As Long

            ' Values recorded by Escape are written back as DWORD. Values not recorded are
            ' deleted, so a value that appears during the question does not outlive it.
            For Each regKey As String In _TmpRegKeyList
                If _TmpRegValueList.TryGetValue(regKey, tmpRegValue) Then
                    registryKey.SetValue(regKey, tmpRegValue, RegistryValueKind.DWord)
                Else
                    If IsNothing(registryKey.GetValue(regKey)) = False Then
                        registryKey.DeleteValue(regKey)
                    End If
                End If
            Next

            registryKey.Close()
        End Sub

    End Class

    Public Class CustomMargin
        Inherits EscapeRegList

        Public Sub New()
            MyBase._TmpRegKeyList = New String() {"CustomTopMargin", "CustomBottomMargin", "CustomLeftMargin", "CustomRightMargin"}

        End Sub
    End Class

    Public Class KeepUnsavedChanges
        Inherits EscapeRegList

        Public Sub New()
            MyBase._TmpRegKeyList = New String() {"KeepUnsavedChanges"}

        End Sub
    End Class

    ''' <summary>
    ''' Saves and then replaces AccessVBOM and VBAWarnings under OfficeSecurityKey and
    ''' DisableTrustedDocuments under its Trusted Documents subkey.
    ''' </summary>
    Public Class MacroRegValues

        Private Shared ReadOnly _TrustedDocumentsPath As String = System.IO.Path.Combine(MOS365.clsMos.OfficeSecurityKey, "Trusted Documents")
        Private Shared _FilePath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "userSettings.xml")

        Public _tmpAccessVBOM As Long = 0
        Public _tmpVBAWarnings As Long = 2
        Public _tmpDisableTrustedDocuments As Long = 0

        ''' <summary>
        ''' マクロのレジストリ値の退避
        ''' </summary>
        ''' <param name="accessVBOM">AccessVBOMの設定</param>
        ''' <param name="VBAWarnings">VBAWarningsの設定</param>
        ''' <param name="DisableTrustedDocuments">DisableTrustedDocumentsの設定</param>
        Public Sub Escape(Optional accessVBOM As Long = 1,
                          Optional VBAWarnings As Long = 2,
                          Optional DisableTrustedDocuments As Long = 1)
            ' Any exception ends the method silently, so later settings may be left unsaved or
            ' unchanged.
            Try

                Dim registryKey As Microsoft.Win32.RegistryKey
                Dim tmpValue As Object

                '開発ツールのVBAプロジェクト オブジェクト モデルへの信頼を取得する
                registryKey = My.Computer.Registry.CurrentUser.CreateSubKey(MOS365.clsMos.OfficeSecurityKey)
                tmpValue = registryKey.GetValue("AccessVBOM")
                ' Absent values are saved as 0, 2 and 0, and Restore later writes these back as
                ' real DWORDs.
                _tmpAccessVBOM = 0
                If IsNothing(tmpValue) = False Then
                    _tmpAccessVBOM = CLng(tmpValue)
                End If
                clsCommon.WriteUserSettingsXml(_FilePath, "AccessVBOM", _tmpAccessVBOM)

                'マクロ設定をバックアップする
                registryKey.SetValue("AccessVBOM", accessVBOM, RegistryValueKind.DWord)
                'マクロ警告とその後処理設定を保存する
                tmpValue = registryKey.GetValue("VBAWarnings")
                _tmpVBAWarnings = 2
                If IsNothing(tmpValue) = False Then
                    _tmpVBAWarnings = CLng(tmpValue)
                End If
                clsCommon.WriteUserSettingsXml(_FilePath, "VBAWarnings", _tmpVBAWarnings)
                registryKey.SetValue("VBAWarnings", VBAWarnings, RegistryValueKind.DWord)
                registryKey.Close()

                '信頼できる保存場所すべてを無効にする
                registryKey = My.Computer.Registry.CurrentUser.CreateSubKey(_TrustedDocumentsPath)
                tmpValue = registryKey.GetValue("DisableTrustedDocuments")
                _tmpDisableTrustedDocuments = 0
                If IsNothing(tmpValue) = False Then
                    _tmpDisableTrustedDocuments = CLng(tmpValue)
                End If
                clsCommon.WriteUserSettingsXml(_FilePath, "DisableTrustedDocuments", _tmpDisableTrustedDocuments)
                registryKey.SetValue("DisableTrustedDocuments", DisableTrustedDocuments, RegistryValueKind.DWord)
                ' Each value is written to userSettings.xml before it is overwritten, so Restore
                ' reads back the pre-question value.
                registryKey.Close()

            Catch ex As Exception

            End Try
        End Sub

        Public Sub Restore()

            Try

                Dim registryKey As Microsoft.Win32.RegistryKey

                '開発ツールのVBAプロジェクト オブジェクト モデルへの信頼を復元する
                registryKey = My.Computer.Registry.CurrentUser.CreateSubKey(MOS365.clsMos.OfficeSecurityKey)
                ' Values come from userSettings.xml rather than the fields, so a restore still
                ' works in a later run that never called Escape.
                registryKey.SetValue("AccessVBOM", clsCommon.ReadUserSettingsXml(_FilePath, "AccessVBOM"), RegistryValueKind.DWord)
                'マクロ警告とその後処理設定を復元する
                registryKey.SetValue("VBAWarnings", clsCommon.ReadUserSettingsXml(_FilePath, "VBAWarnings"), RegistryValueKind.DWord)
                registryKey.Close()

                '信頼できる保存場所すべてを復元する
                registryKey = My.Computer.Registry.CurrentUser.CreateSubKey(_TrustedDocumentsPath)
                registryKey.SetValue("DisableTrustedDocuments", clsCommon.ReadUserSettingsXml(_FilePath, "DisableTrustedDocuments"), RegistryValueKind.DWord)
                registryKey.Close()

            Catch ex As Exception

            End Try

        End Sub

    End Class

    Public Class SymbolMruRegValues
        Private Shared _FilePath As String = System.IO.Path.Combine(MOS365.clsMosBase.GetHistoyFolderPath(), "userSettingsSymbol.xml")
        ''' <summary>
        ''' Overwrites any earlier backup file, so only the latest snapshot is kept.
        ''' </summary>
        Public Sub Escape()
            Dim tmpSymbolMru As Byte() = MOS365.clsOfficeQuest.GetSymbolMRU()
            ' Base64 text is plain ASCII, so writing it as shift_jis does not alter it.
            Dim tmpSymbolMruBase64 As String = Convert.ToBase64String(tmpSymbolMru)
            Dim sw = New StreamWriter(_FilePath, False, System.Text.Encoding.GetEncoding("shift_jis"))
            sw.Write(tmpSymbolMruBase64)
            sw.Close()
        End Sub

        ''' <summary>
        ''' Only runs when the file exists, and the file is deleted afterwards, so each Escape can
        ''' be restored once. Malformed Base64 throws before the delete.
        ''' </summary>
        Public Sub Restore()
            If System.IO.File.Exists(_FilePath) = True Then
                Dim sr = New StreamReader(_FilePath, System.Text.Encoding.GetEncoding("shift_jis"))
                Dim tmpSymbolMruBase64 As String = sr.ReadToEnd()
                sr.Close()
                Dim tmpSymbolMru As Byte()
                tmpSymbolMru = Convert.FromBase64String(tmpSymbolMruBase64)
                MOS365.clsOfficeQuest.SetSymbolMRU(tmpSymbolMru)
                File.Delete(_FilePath)
            End If
        End Sub
    End Class
#End Region

End Class
