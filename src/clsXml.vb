''' <summary>
''' XMLファイルの読み込みと名前空間の登録
''' </summary>
Public Module clsXml
    ''' <summary>
    ''' ファイルが無い場合、isCreateがTrueなら空の文書を、FalseならNothingを返す
    ''' </summary>
    Public Function LoadXml(filePath As String, isCreate As Boolean) As System.Xml.XmlDocument
        Dim doc As New System.Xml.XmlDocument
        If System.IO.File.Exists(filePath) Then
            doc.Load(filePath)
        ElseIf Not isCreate Then
            Return Nothing
        End If
        Return doc
    End Function

    Public Function GetRootNode(doc As System.Xml.XmlDocument) As System.Xml.XmlNode
        Return doc.DocumentElement
    End Function

    ''' <summary>
    ''' clsMos.XmlNamespaceListの接頭辞をすべて登録する
    ''' </summary>
    Public Sub AddNamespace(nsmgr As System.Xml.XmlNamespaceManager)
        For Each pair As String() In clsMos.XmlNamespaceList
            nsmgr.AddNamespace(pair(0), pair(1))
        Next
    End Sub
End Module
