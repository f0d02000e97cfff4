' Sets up, cleans up and grades a Word task about a building block stored in a separate template.
' Before the task it attaches a sheet of the workbook in the study folder to the active document
' as a mail merge data source. Afterwards it closes Office, backs up the template unless the exam
' has ended, and deletes the template, any copy under Result and the workbook. Mark finds the
' loaded template by name and looks for a quick-part entry with the expected name, category and
' empty description. It also compares the text in the template's glossary part with the text of
' the first autoshape, and AfterClose removes the template and its backup.
Imports log4net
Imports System.Xml
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Public Class Q3_09
    Inherits Q3_Pj3Base
    '森のみどり会名簿.xlsxを開く
    Private logger As ILog = LogManager.GetLogger("LQ309")
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Only in task mode, the data source is the sheet named in the SELECT query; any error, such
    ''' as a missing workbook, is swallowed so the task still opens.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        MyBase.BeforeProject(isTask)

        If isTask Then
            Try
                Dim mailMerge As Word.MailMerge = _Word.App.ActiveDocument.MailMerge
                Dim mikeiFile As String = IO.Path.Combine(StudyCurrentFolderPath, "森のみどり会名簿.xlsx")
                mailMerge.OpenDataSource(mikeiFile, SQLStatement:="SELECT * FROM [名簿$]")
            Catch ex As Exception

            End Try
        End If


    End Sub


    Public Overrides Sub AfterProject(isTask As Boolean)
        MyBase.AfterProject(isTask)
        If isTask Then
            Dim studyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                        clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim qfileName As String = "Building Blocks Midori.dotx"
            Dim quesFile As String = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), qfileName)

            Dim afterFile As String
            Dim resultFile As String
            Dim rirekiFolder As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            Dim exm As fomExam = My.Forms.fomExam
            ' Office is closed before any of the files below is copied or deleted.
            _App.CloseOffice(False)

            'オフィスがcloaseしない場合があるので　テンプレートファイルを削除する。その前にbackupする。
            If exm.ExamEnd = False Then
                ' The backup keeps the template's file name inside the history folder's backup
                ' subfolder, and AfterClose deletes it later.
                Dim backFile As String = IO.Path.Combine(rirekiFolder, "Building Blocks Midori.dotx")
                clsCommon.CopyFile(quesFile, backFile)
            End If

            ' The template is deleted whether or not the exam has ended, so after a finished exam
            ' no backup copy is left.
            clsCommon.DeleteFile(quesFile, 0)

            ' The Result folder sits beside the study folder, under the study documents folder on
            ' the desktop.
            resultFile = IO.Path.Combine(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                                clsMos._StudyDocumentsFolderName, "Result"),
                                                "Building Blocks Midori.dotx")

            If IO.File.Exists(resultFile) Then
                clsCommon.DeleteFile(resultFile, 0)
            End If

            afterFile = IO.Path.Combine(studyFolderPath, "森のみどり会名簿.xlsx")

            If IO.File.Exists(afterFile) Then
                clsCommon.DeleteFile(afterFile, 0)
            End If

        End If



    End Sub

    ''' <summary>
    ''' Deletes the same template path as AfterProject, plus its backup; the existence checks skip
    ''' files that AfterProject already removed.
    ''' </summary>
    Public Overrides Sub AfterClose()
        Dim studyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                             clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim rirekiFolder As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim resoucesFolderPath As String = clsMosBase.GetResourcesFolderPath(3)
        Dim qfileName As String = "Building Blocks Midori.dotx"
        Dim quesFile As String = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), qfileName)
        Dim backupFile As String = IO.Path.Combine(rirekiFolder, qfileName)

        If IO.File.Exists(quesFile) Then
            clsCommon.DeleteFile(quesFile, 0)
        End If

        If IO.File.Exists(backupFile) Then
            clsCommon.DeleteFile(backupFile, 0)
        End If
    End Sub


    ''' <summary>
    ''' Returns clsResult.IsRight over the checks added below; the Finally block deletes the
    ''' unpacked XML on every path, including the early Return.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        Dim xmlFolder As String = ""
        Dim xmlfile As String = ""
        logger.Info("QE01")

        Try
            Dim doc As Word.Document = _Word.App.ActiveDocument
            Dim bb As Word.BuildingBlock = Nothing
            ' Only a template whose Name equals the file name is inspected; if none is loaded, no
            ' text check is added and only the building-block check runs.
            For Each tmp As Word.Template In _Word.App.Templates
                If tmp.Name = "Building Blocks Midori.dotx" Then
                    ' BuildingBlockEntries is 1-based, and if several entries match, the last one
                    ' is kept in bb.
                    For i = 1 To tmp.BuildingBlockEntries.Count
                        If tmp.BuildingBlockEntries.Item(i).Name = "初回" AndAlso
                           tmp.BuildingBlockEntries.Item(i).Description = "" AndAlso
                           tmp.BuildingBlockEntries.Item(i).Type.Name = "クイック パーツ" AndAlso
                           tmp.BuildingBlockEntries.Item(i).Category.Name = "全般" Then
                            bb = tmp.BuildingBlockEntries.Item(i)
                        End If
                    Next

                    Dim xmldoc As New XmlDocument
                    Dim outputFileXMLDoc As New XmlDocument
                    Dim xmlResult As New XmlDocument
                    Dim xmlNameTable As XmlNameTable = xmldoc.NameTable
                    Dim xmlNamespaceManager As New XmlNamespaceManager(xmlNameTable)
                    clsXml.AddNamespace(xmlNamespaceManager)

                    ' WriteWordXML unpacks the template into a folder; an empty path makes Mark
                    ' return False before the building-block check is added.
                    xmlFolder = clsWordQuest.WriteWordXML(IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), "Building Blocks Midori.dotx"))
                    xmlfile = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), "_Building Blocks Midori.dotx")

                    If xmlFolder.Length <= 0 Then Return False
                    ' In Office Open XML, word/glossary/document.xml holds the template's
                    ' building-block content.
                    xmldoc.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(xmlFolder, "word\glossary\document.xml")))

                    Dim nodeList = xmldoc.SelectNodes("//w:t", xmlNamespaceManager)
                    Dim arr() As String = {}
                    ' Takes items 1 through Count - 18 of the w:t list; with 20 w:t nodes, only
                    ' items 1 and 2 are collected.
                    For i = 1 To nodeList.Count - 18
                        ' arr starts empty, so UBound is -1 and the first index is 0, and each
                        ' pass grows the array by one.
                        Dim idx As Integer = UBound(arr) + 1
                        ReDim Preserve arr(idx)
                        arr(idx) = nodeList.Item(i).InnerText
                    Next
                    Dim original As String = Join(arr, " ")


                    ' shapeIdx stays 0 when the document has no autoshape, and then no text
                    ' comparison is added.
                    Dim shapeIdx As Integer = 0
                    For i = 1 To doc.Shapes.Count
                        If (doc.Shapes(i).Type = MsoShapeType.msoAutoShape) Then
                            shapeIdx = i
                            Exit For
                        End If
                    Next
                    If shapeIdx > 0 Then
                        Dim s As String = doc.Shapes(shapeIdx).TextFrame.TextRange.Text
                        'オブジェクトのテキストをそのままコピーしているのに スペース1個 が入る。何故か・・・
                        original = Replace(original, " ", "")
                        ' The shape text ends with a paragraph mark. For example, joined parts "ab
                        ' c" become "abc" and match shape text "abc" plus vbCr once the CR is
                        ' removed.
                        s = Replace(s, vbCr, "")

                        result.AddResult(original = s)
                    End If


                End If
            Next

            ' bb is set only when an entry matched all four conditions.
            result.AddResult(Not IsNothing(bb))

            doc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")


            result.AddResult(False)
        Finally
            clsWordQuest.DeleteWordXML(xmlFolder, xmlfile)
        End Try


        logger.Info("QE02")
        Return result.IsRight
    End Function
End Class
