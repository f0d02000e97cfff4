' Plain stand-in for the VBA extensibility interop library (Microsoft.Vbe.Interop), written from the program's callers.
Namespace Microsoft.Vbe.Interop

    Public Class VBProject
        Public Property VBComponents As New VBComponents
    End Class

    Public Class VBComponents
        Inherits Microsoft.Office.Interop.Word.StubCollection(Of VBComponent)
    End Class

    Public Class VBComponent
        Public Property Name As String
        Public Property CodeModule As New CodeModule
    End Class

    Public Class CodeModule
        Private _Lines As New List(Of String)

        Public Property Name As String

        Public ReadOnly Property CountOfLines As Integer
            Get
                Return _Lines.Count
            End Get
        End Property

        Public ReadOnly Property Lines(StartLine As Integer, Count As Integer) As String
            Get
                Return String.Join(vbCrLf, _Lines.GetRange(StartLine - 1, Count))
            End Get
        End Property

        Public Sub AddFromString([String] As String)
            _Lines.AddRange([String].Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None))
        End Sub
    End Class

End Namespace
