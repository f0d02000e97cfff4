' Plain stand-in for the Word interop library (application, documents, collections), written from the program's callers.

Namespace Microsoft.Office.Interop.Word

    Public Class StubCollection(Of T)
        Implements IEnumerable

        Public List As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As T
            Get
                If TypeOf Index Is String Then
                    For Each x As Object In List
                        If String.Compare(x.Name, Index, True) = 0 Then Return x
                    Next
                    Throw New COMException("The requested member of the collection does not exist.")
                End If
                Return List(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class _Application
        Public ReadOnly Property ActiveDocument As Document
            Get
                If Documents.Count = 0 Then Throw New COMException("This command is not available because no document is open.")
                Return Documents.List(Documents.Count - 1)
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return TryCast(Me, Application)
            End Get
        End Property

        Public Property ActiveWindow As New Window
        Public Property Bibliography As New Bibliography
        Public Property Browser As New Browser
        Public Property CommandBars As New Microsoft.Office.Core.CommandBars
        Public Property DefaultLegalBlackline As Boolean
        Public Property Dialogs As New Dialogs
        Public Property DisplayRecentFiles As Boolean
        Public Property Documents As New Documents
        Public Property NormalTemplate As New Template
        Public Property Options As New Options
        Public Property Selection As New Selection
        Public Property Templates As New Templates
        Public Property Visible As Boolean

        Public Sub Quit(Optional ByRef SaveChanges As Object = Nothing, Optional ByRef OriginalFormat As Object = Nothing, Optional ByRef RouteDocument As Object = Nothing)
            Documents.List.Clear()
        End Sub
    End Class

    <ProgId("Word.Application")>
    Public Class Application
        Inherits _Application
    End Class

    Public Class Documents
        Inherits StubCollection(Of Document)

        Public Function Open(ByRef FileName As Object, Optional ByRef ConfirmConversions As Object = Nothing, Optional ByRef [ReadOnly] As Object = Nothing,
                             Optional ByRef AddToRecentFiles As Object = Nothing, Optional ByRef PasswordDocument As Object = Nothing, Optional ByRef PasswordTemplate As Object = Nothing,
                             Optional ByRef Revert As Object = Nothing, Optional ByRef WritePasswordDocument As Object = Nothing, Optional ByRef WritePasswordTemplate As Object = Nothing,
                             Optional ByRef Format As Object = Nothing, Optional ByRef Encoding As Object = Nothing, Optional ByRef Visible As Object = Nothing,
                             Optional ByRef OpenAndRepair As Object = Nothing, Optional ByRef DocumentDirection As Object = Nothing, Optional ByRef NoEncodingDialog As Object = Nothing,
                             Optional ByRef XMLTransform As Object = Nothing) As Document
            Dim file As String = CStr(FileName)
            If Not IO.File.Exists(file) Then Throw New IO.FileNotFoundException("The file does not exist.", file)
            ' a file that a document was saved to, not replaced since, opens as that document was saved
            Dim saved As Tuple(Of Document, Date) = Nothing
            Dim doc As Document
            If _Saved.TryGetValue(IO.Path.GetFullPath(file), saved) AndAlso saved.Item2 = IO.File.GetLastWriteTimeUtc(file) Then
                doc = saved.Item1
                doc._Documents = Me
                List.Remove(doc)
                List.Add(doc)
                doc.SetFile(file)
            Else
                doc = AddDocument(file)
            End If
            doc._SourcePath = file
            Return doc
        End Function

        ' saved documents by file, with the file's time of that save; kept for the program's run
        Friend Shared _Saved As New Dictionary(Of String, Tuple(Of Document, Date))(StringComparer.OrdinalIgnoreCase)

        Public Function Add(Optional ByRef Template As Object = Nothing, Optional ByRef NewTemplate As Object = Nothing, Optional ByRef DocumentType As Object = Nothing, Optional ByRef Visible As Object = Nothing) As Document
            Return AddDocument("Document" & (Count + 1))
        End Function

        Private Function AddDocument(fileName As String) As Document
            Dim doc As New Document With {._Documents = Me}
            doc.SetFile(fileName)
            List.Add(doc)
            Return doc
        End Function
    End Class

    Public Class _Document
        Friend _Documents As Documents
        Friend _SourcePath As String
        Private _Password As Object

        Public Property AutoFormatOverride As Boolean
        Public Property AutoHyphenation As Boolean
        Public Property Bibliography As New Bibliography
        Public Property Content As New Range
        Public Property EnforceStyle As Boolean
        Public Property Fields As New Fields
        Public Property Final As Boolean
        Public Property FullName As String
        Public Property HasPassword As Boolean
        Public Property Indexes As New Indexes
        Public Property InlineShapes As New InlineShapes
        Public Property LockQuickStyleSet As Boolean
        Public Property LockTheme As Boolean
        Public Property MailMerge As New MailMerge
        Public Property Name As String
        Public Property Paragraphs As New Paragraphs
        Public Property Path As String
        Public Property ProtectionType As WdProtectionType = WdProtectionType.wdNoProtection
        Public Property Revisions As New Revisions
        Public Property Sections As New Sections
        Public Property Shapes As New Shapes
        Public Property Styles As New Styles
        Public Property Tables As New Tables
        Public Property TablesOfFigures As New TablesOfFigures
        Public Property TrackFormatting As Boolean
        Public Property TrackMoves As Boolean
        Public Property TrackRevisions As Boolean
        Public Property VBProject As New Microsoft.Vbe.Interop.VBProject
        Public Property WordOpenXML As String

        Public Function Range(Optional ByRef Start As Object = Nothing, Optional ByRef [End] As Object = Nothing) As Range
            If Start Is Nothing AndAlso [End] Is Nothing Then Return Content
            Return New Range With {.Start = CInt(Start), .End = CInt([End])}
        End Function

        Public Sub Protect(Type As WdProtectionType, Optional ByRef NoReset As Object = Nothing, Optional ByRef Password As Object = Nothing,
                           Optional ByRef UseIRM As Object = Nothing, Optional ByRef EnforceStyleLock As Object = Nothing)
            ProtectionType = Type
            _Password = Password
        End Sub

        Public Sub Unprotect(Optional ByRef Password As Object = Nothing)
            If CStr(_Password) <> "" AndAlso CStr(Password) <> CStr(_Password) Then Throw New COMException("The password is incorrect.")
            ProtectionType = WdProtectionType.wdNoProtection
            _Password = Nothing
        End Sub

        Public Sub UndoClear()
        End Sub

        Public Sub Save()
            CopySource(FullName)
        End Sub

        Public Sub SaveAs(Optional ByRef FileName As Object = Nothing, Optional ByRef FileFormat As Object = Nothing, Optional ByRef LockComments As Object = Nothing,
                          Optional ByRef Password As Object = Nothing, Optional ByRef AddToRecentFiles As Object = Nothing, Optional ByRef WritePassword As Object = Nothing,
                          Optional ByRef ReadOnlyRecommended As Object = Nothing, Optional ByRef EmbedTrueTypeFonts As Object = Nothing, Optional ByRef SaveNativePictureFormat As Object = Nothing,
                          Optional ByRef SaveFormsData As Object = Nothing, Optional ByRef SaveAsAOCELetter As Object = Nothing, Optional ByRef Encoding As Object = Nothing,
                          Optional ByRef InsertLineBreaks As Object = Nothing, Optional ByRef AllowSubstitutions As Object = Nothing, Optional ByRef LineEnding As Object = Nothing,
                          Optional ByRef AddBiDiMarks As Object = Nothing)
            If FileName Is Nothing OrElse TypeOf FileName Is System.Reflection.Missing Then
                Save()
                Return
            End If
            CopySource(CStr(FileName))
            SetFile(CStr(FileName))
        End Sub

        Public Sub SaveAs2(Optional ByRef FileName As Object = Nothing, Optional ByRef FileFormat As Object = Nothing, Optional ByRef LockComments As Object = Nothing,
                           Optional ByRef Password As Object = Nothing, Optional ByRef AddToRecentFiles As Object = Nothing, Optional ByRef WritePassword As Object = Nothing,
                           Optional ByRef ReadOnlyRecommended As Object = Nothing, Optional ByRef EmbedTrueTypeFonts As Object = Nothing, Optional ByRef SaveNativePictureFormat As Object = Nothing,
                           Optional ByRef SaveFormsData As Object = Nothing, Optional ByRef SaveAsAOCELetter As Object = Nothing, Optional ByRef Encoding As Object = Nothing,
                           Optional ByRef InsertLineBreaks As Object = Nothing, Optional ByRef AllowSubstitutions As Object = Nothing, Optional ByRef LineEnding As Object = Nothing,
                           Optional ByRef AddBiDiMarks As Object = Nothing, Optional ByRef CompatibilityMode As Object = Nothing)
            SaveAs(FileName)
        End Sub

        Public Sub Close(Optional ByRef SaveChanges As Object = Nothing, Optional ByRef OriginalFormat As Object = Nothing, Optional ByRef RouteDocument As Object = Nothing)
            If _Documents IsNot Nothing Then _Documents.List.Remove(Me)
        End Sub

        Private Sub CopySource(target As String)
            If _SourcePath Is Nothing Then Return
            If IO.Path.GetFullPath(_SourcePath) <> IO.Path.GetFullPath(target) Then IO.File.Copy(_SourcePath, target, True)
            IO.File.SetLastWriteTimeUtc(target, Date.UtcNow)
            _SourcePath = target
            Documents._Saved(IO.Path.GetFullPath(target)) = Tuple.Create(CType(Me, Document), IO.File.GetLastWriteTimeUtc(target))
        End Sub

        Friend Sub SetFile(fileName As String)
            FullName = fileName
            Name = IO.Path.GetFileName(fileName)
            Path = IO.Path.GetDirectoryName(fileName)
        End Sub
    End Class

    <ProgId("Word.Document")>
    Public Class Document
        Inherits _Document
    End Class

End Namespace
