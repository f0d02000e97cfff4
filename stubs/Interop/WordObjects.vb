' Plain stand-in for the Word interop library (ranges, formats and the other objects), written from the program's callers.
Namespace Microsoft.Office.Interop.Word

    Public Class Bibliography
        Public Property BibliographyStyle As String
        Public Property Sources As New Sources
    End Class

    Public Class Border
        Public Property LineStyle As WdLineStyle
    End Class

    Public Class Borders
        Inherits StubCollection(Of Border)
    End Class

    Public Class Browser
        Public Property Target As WdBrowseTarget
    End Class

    Public Class BuildingBlock
        Public Property Category As New Category
        Public Property Description As String
        Public Property InsertOptions As Integer
        Public Property Name As String
        Public Property Type As New BuildingBlockType
    End Class

    Public Class BuildingBlockEntries
        Inherits StubCollection(Of BuildingBlock)
    End Class

    Public Class BuildingBlockType
        Public Property Name As String
    End Class

    Public Class Category
        Public Property Name As String
    End Class

    Public Class Characters
        Inherits StubCollection(Of Range)
    End Class

    Public Class ColorFormat
        Public Property RGB As Integer
    End Class

    Public Class Columns
        Inherits StubCollection(Of Object)
    End Class

    Public Class Dialog
        Public Function Show(Optional ByRef TimeOut As Object = Nothing) As Integer
            Return 0
        End Function
    End Class

    Public Class Dialogs
        Private _Dialogs As New Dictionary(Of WdWordDialog, Dialog)

        Default Public ReadOnly Property Item(Index As WdWordDialog) As Dialog
            Get
                If Not _Dialogs.ContainsKey(Index) Then _Dialogs(Index) = New Dialog
                Return _Dialogs(Index)
            End Get
        End Property
    End Class

    Public Class Field
        Public Property Code As New Range
        Public Property Type As WdFieldType
    End Class

    Public Class Fields
        Inherits StubCollection(Of Field)
    End Class

    Public Class Find
        Public Property IgnorePunct As Boolean
        Public Property IgnoreSpace As Boolean
        Public Property MatchAllWordForms As Boolean
        Public Property MatchByte As Boolean
        Public Property MatchCase As Boolean
        Public Property MatchFuzzy As Boolean
        Public Property MatchPrefix As Boolean
        Public Property MatchSoundsLike As Boolean
        Public Property MatchSuffix As Boolean
        Public Property MatchWholeWord As Boolean
        Public Property MatchWildcards As Boolean
        Public Property Replacement As New Replacement
        Public Property Text As String

        Public Sub ClearFormatting()
        End Sub

        Public Function ClearHitHighlight() As Boolean
            Return False
        End Function

        Public Function Execute(Optional ByRef FindText As Object = Nothing, Optional ByRef MatchCase As Object = Nothing, Optional ByRef MatchWholeWord As Object = Nothing,
                                Optional ByRef MatchWildcards As Object = Nothing, Optional ByRef MatchSoundsLike As Object = Nothing, Optional ByRef MatchAllWordForms As Object = Nothing,
                                Optional ByRef Forward As Object = Nothing, Optional ByRef Wrap As Object = Nothing, Optional ByRef Format As Object = Nothing,
                                Optional ByRef ReplaceWith As Object = Nothing, Optional ByRef Replace As Object = Nothing, Optional ByRef MatchKashida As Object = Nothing,
                                Optional ByRef MatchDiacritics As Object = Nothing, Optional ByRef MatchAlefHamza As Object = Nothing, Optional ByRef MatchControl As Object = Nothing) As Boolean
            Return False
        End Function
    End Class

    Public Class Font
        Public Property AllCaps As Integer
        Public Property Bold As Integer
        Public Property Borders As New Borders
        Public Property Color As WdColor
        Public Property ColorIndex As WdColorIndex
        Public Property ColorIndexBi As WdColorIndex
        Public Property DoubleStrikeThrough As Integer
        Public Property Emboss As Integer
        Public Property Italic As Integer
        Public Property Kerning As Single
        Public Property Name As String
        Public Property NameFarEast As String
        Public Property Outline As Integer
        Public Property Shadow As Integer
        Public Property Size As Single
        Public Property StrikeThrough As Integer
        Public Property TextColor As New ColorFormat
        Public Property TextShadow As New Microsoft.Office.Core.ShadowFormat
        Public Property Underline As WdUnderline
    End Class

    Public Class HeaderFooter
        Public Property Range As New Range
    End Class

    Public Class HeadersFooters
        Inherits StubCollection(Of HeaderFooter)
    End Class

    Public Class Index
        Public Property Filter As WdIndexFilter
        Public Property IndexLanguage As WdLanguageID
        Public Property NumberOfColumns As Integer
        Public Property Range As New Range
        Public Property RightAlignPageNumbers As Boolean
        Public Property TabLeader As WdTabLeader
    End Class

    Public Class Indexes
        Inherits StubCollection(Of Index)
        Public Property Format As WdIndexFormat
    End Class

    Public Class InlineShape
        Public Property AlternativeText As String
        Public Property LinkFormat As New LinkFormat
        Public Property Range As New Range
        Public Property Type As WdInlineShapeType
    End Class

    Public Class InlineShapes
        Inherits StubCollection(Of InlineShape)
    End Class

    Public Class LinkFormat
        Public Property SourceFullName As String
        Public Property SourceName As String

        Public Sub Update()
        End Sub
    End Class

    Public Class ListFormat
        Public Property ListString As String
        Public Property ListTemplate As New ListTemplate
        Public Property ListType As WdListType

        Public Sub ApplyListTemplate(ListTemplate As ListTemplate, Optional ByRef ContinuePreviousList As Object = Nothing, Optional ByRef ApplyTo As Object = Nothing, Optional ByRef DefaultListBehavior As Object = Nothing)
            Me.ListTemplate = ListTemplate
        End Sub
    End Class

    Public Class ListTemplate
    End Class

    Public Class MailMerge
        Public Property DataSource As New MailMergeDataSource
        Public Property MainDocumentType As WdMailMergeMainDocType = WdMailMergeMainDocType.wdNotAMergeDocument
        Public Property ViewMailMergeFieldCodes As Integer

        Public Sub OpenDataSource(Name As String, Optional ByRef Format As Object = Nothing, Optional ByRef ConfirmConversions As Object = Nothing, Optional ByRef [ReadOnly] As Object = Nothing,
                                  Optional ByRef LinkToSource As Object = Nothing, Optional ByRef AddToRecentFiles As Object = Nothing, Optional ByRef PasswordDocument As Object = Nothing,
                                  Optional ByRef PasswordTemplate As Object = Nothing, Optional ByRef Revert As Object = Nothing, Optional ByRef WritePasswordDocument As Object = Nothing,
                                  Optional ByRef WritePasswordTemplate As Object = Nothing, Optional ByRef Connection As Object = Nothing, Optional ByRef SQLStatement As Object = Nothing,
                                  Optional ByRef SQLStatement1 As Object = Nothing, Optional ByRef OpenExclusive As Object = Nothing, Optional ByRef SubType As Object = Nothing)
            DataSource.Name = Name
            DataSource.QueryString = Text(SQLStatement) & Text(SQLStatement1)
        End Sub

        Private Shared Function Text(value As Object) As String
            If TypeOf value Is String Then Return value
            Return ""
        End Function
    End Class

    Public Class MailMergeDataSource
        Public Property ActiveRecord As WdMailMergeActiveRecord
        Public Property Included As Boolean
        Public Property Name As String
        Public Property QueryString As String
        Public Property RecordCount As Integer

        Public Sub SetAllIncludedFlags(Included As Boolean)
            Me.Included = Included
        End Sub
    End Class

    Public Class Options
        Public Property DeletedTextColor As WdColorIndex
        Public Property DeletedTextMark As WdDeletedTextMark
        Public Property InsertedTextColor As WdColorIndex
        Public Property InsertedTextMark As WdInsertedTextMark
        Public Property MoveFromTextColor As WdColorIndex
        Public Property MoveToTextColor As WdColorIndex
        Public Property PrintBackgrounds As Boolean
        Public Property RevisedPropertiesColor As WdColorIndex
        Public Property RevisedPropertiesMark As WdRevisedPropertiesMark
        Public Property SaveInterval As Integer
    End Class

    Public Class Pane
        Public Property View As New View
    End Class

    Public Class Paragraph
        Public Property PageBreakBefore As Integer
        Public Property Range As New Range
    End Class

    Public Class ParagraphFormat
        Public Property Alignment As WdParagraphAlignment
    End Class

    Public Class Paragraphs
        Inherits StubCollection(Of Paragraph)
        Public Property Alignment As WdParagraphAlignment

        Public ReadOnly Property Last As Paragraph
            Get
                Return List.LastOrDefault()
            End Get
        End Property
    End Class

    Public Class Range
        Private _Information As New Dictionary(Of WdInformation, Object)

        Public Property Characters As New Characters
        Public Property [End] As Integer
        Public Property Fields As New Fields
        Public Property Find As New Find
        Public Property Font As New Font
        Public Property InlineShapes As New InlineShapes
        Public Property ListFormat As New ListFormat
        Public Property ParagraphFormat As New ParagraphFormat
        Public Property Paragraphs As New Paragraphs
        Public Property Sentences As New Sentences
        Public Property Start As Integer
        Public Property Text As String
        Public Property WordOpenXML As String

        Public Property Information(Type As WdInformation) As Object
            Get
                If _Information.ContainsKey(Type) Then Return _Information(Type)
                Return Nothing
            End Get
            Set(value As Object)
                _Information(Type) = value
            End Set
        End Property
    End Class

    Public Class Replacement
        Public Property Text As String

        Public Sub ClearFormatting()
        End Sub
    End Class

    Public Class Revision
        Public Property FormatDescription As String
        Public Property Range As New Range
        Public Property Type As WdRevisionType
    End Class

    Public Class Revisions
        Inherits StubCollection(Of Revision)
    End Class

    Public Class RevisionsFilter
        Public Property Markup As WdRevisionsMarkup
        Public Property View As WdRevisionsView
    End Class

    Public Class Rows
        Inherits StubCollection(Of Object)
    End Class

    Public Class Section
        Public Property Footers As New HeadersFooters
        Public Property Headers As New HeadersFooters
        Public Property Range As New Range
    End Class

    Public Class Sections
        Inherits StubCollection(Of Section)
    End Class

    Public Class Selection
        Public Property Find As New Find

        Public Function Move(Optional ByRef Unit As Object = Nothing, Optional ByRef Count As Object = Nothing) As Integer
            Return 0
        End Function
    End Class

    Public Class Sentences
        Inherits StubCollection(Of Range)
    End Class

    Public Class Shape
        Public Property AlternativeText As String
        Public Property Height As Single
        Public Property TextFrame As New TextFrame
        Public Property Top As Single
        Public Property Type As Microsoft.Office.Core.MsoShapeType
    End Class

    Public Class Shapes
        Inherits StubCollection(Of Shape)
    End Class

    Public Class Source
        Private _Fields As New Dictionary(Of String, String)

        Public Property Field(Name As String) As String
            Get
                If _Fields.ContainsKey(Name) Then Return _Fields(Name)
                Return Nothing
            End Get
            Set(value As String)
                _Fields(Name) = value
            End Set
        End Property
    End Class

    Public Class Sources
        Inherits StubCollection(Of Source)
    End Class

    Public Class Style
        Public Property Font As New Font
        Public Property NameLocal As String
    End Class

    Public Class Styles
        Inherits StubCollection(Of Style)
    End Class

    Public Class Table
        Public Property Columns As New Columns
        Public Property Range As New Range
        Public Property Rows As New Rows
    End Class

    Public Class Tables
        Inherits StubCollection(Of Table)
    End Class

    Public Class TableOfFigures
        Public Property Caption As Object
        Public Property Range As New Range
        Public Property TabLeader As WdTabLeader
        Public Property UseHeadingStyles As Boolean
    End Class

    Public Class TablesOfFigures
        Inherits StubCollection(Of TableOfFigures)
    End Class

    Public Class Template
        Public Property BuildingBlockEntries As New BuildingBlockEntries
        Public Property Name As String
        Public Property VBProject As New Microsoft.Vbe.Interop.VBProject
    End Class

    Public Class Templates
        Inherits StubCollection(Of Template)
    End Class

    Public Class TextFrame
        Public Property [Next] As TextFrame
        Public Property Previous As TextFrame
        Public Property TextRange As New Range
    End Class

    Public Class View
        Public Property MarkupMode As WdRevisionsMode
        Public Property RevisionsBalloonShowConnectingLines As Boolean
        Public Property RevisionsBalloonSide As WdRevisionsBalloonMargin
        Public Property RevisionsFilter As New RevisionsFilter
        Public Property ShowFieldCodes As Boolean
        Public Property Type As WdViewType
    End Class

    Public Class Window
        Public Property ActivePane As New Pane
        Public Property Hwnd As Integer
        Public Property View As New View
    End Class

End Namespace
