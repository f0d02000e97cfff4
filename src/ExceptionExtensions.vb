Imports System.Runtime.CompilerServices

''' <summary>
''' デバッグ版でだけ使う例外の表示
''' </summary>
Public Module ExceptionExtensions
    <Extension()>
    Public Sub ShowMessage(ex As Exception)
        Debug.WriteLine(ex.ToString)
    End Sub
End Module
