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
    End Class

End Namespace
