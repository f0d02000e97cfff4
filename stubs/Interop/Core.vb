' Plain stand-in for the Office core interop library (Microsoft.Office.Core), written from the program's callers.
Namespace Microsoft.Office.Core

    Public Enum MsoShadowType
        msoShadow21 = 21
    End Enum

    Public Enum MsoShapeType
        msoAutoShape = 1
        msoPicture = 13
        msoTextBox = 17
    End Enum

    Public Class ShadowFormat
        Public Property Type As MsoShadowType
    End Class

    Public Class CommandBar
        Public Property Name As String
        Public Property Visible As Boolean
    End Class

    Public Class CommandBars
        Inherits Microsoft.Office.Interop.Word.StubCollection(Of CommandBar)

        ' Word always has this bar; it is visible while a macro is being recorded.
        Public Sub New()
            List.Add(New CommandBar With {.Name = "Stop Recording"})
        End Sub
    End Class

End Namespace
