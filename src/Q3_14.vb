' Grades a Word citation task. The document must hold exactly one bibliography source: a book
' whose author, title, publisher and year equal fixed values. The first shape's text must begin
' with the citation built from that title, author and year. Any other source count returns False
' at once, and an exception adds a False check. AfterProject deletes the SymbolMRU registry value
' when isTask is False, and AfterClose deletes the sources XML file named by clsWordQuest.
Imports log4net
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Public Class Q3_14
    Inherits Q3_Pj4Base
    Private logger As ILog = LogManager.GetLogger("LQ314")
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub AfterProject(isTask As Boolean)
        If isTask = False Then
            'Symbol
            clsCommon.DeleteRegValue(clsMos.OfficeSymbolKey, "SymbolMRU")
        End If
    End Sub

    Public Overrides Sub AfterClose()
        Dim studyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                              clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim xmlfile As String = clsWordQuest.GetSourcesxmlFileName()
        If IO.File.Exists(xmlfile) Then
            IO.File.Delete(xmlfile)
        End If


    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        logger.Info("QE01")

        Try
            Dim doc As Word.Document = _Word.App.ActiveDocument
            Dim shapes As Word.Shapes = doc.Shapes
            Dim shapeCount As Integer = shapes.Count
            ' Zero sources or extra sources return False here, before any field is compared.
            If doc.Bibliography.Sources.Count <> 1 Then
                Return False
            End If
            Dim s As Word.Source = doc.Bibliography.Sources.Item(1)
            ' Each field is compared as an exact string, so the year must be stored as text equal
            ' to the expected value.
            result.AddResult(s.Field("SourceType") = "Book")
            result.AddResult(s.Field("Author") = "蒼井しずく")
            result.AddResult(s.Field("Title") = "魔法のイルカ")
            result.AddResult(s.Field("Publisher") = "葉山書房")
            result.AddResult(s.Field("Year") = "2024")

            Dim paraCount As Integer = doc.Paragraphs.Count

            ' IndexOf = 0 means the shape text starts with the citation, so trailing text such as
            ' a paragraph mark still passes; a document without shapes throws and scores False.
            result.AddResult(shapes.Item(1).TextFrame.TextRange.Text.IndexOf("魔法のイルカ [蒼井しずく, 2024]") = 0)
            doc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            result.AddResult(False)
        End Try

        logger.Info("QE02")
        Return result.IsRight
    End Function


End Class
