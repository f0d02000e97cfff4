''' <summary>
''' 問題クラスが操作するOfficeアプリケーションの窓口 (Word版はclsWordWindow)
''' </summary>
Public MustInherit Class clsOfficeWindow
    Public MustOverride Sub OpenFile(filePath As String)
    Public MustOverride Sub CloseFile()
    Public MustOverride Sub SaveFile()
    Public MustOverride Sub SaveFile(fileName As String, savePath As String)
    Public MustOverride Sub CloseOffice(isSave As Boolean)
    Public MustOverride Sub CanNotClose()
    Public MustOverride ReadOnly Property Hwnd As Integer
End Class
