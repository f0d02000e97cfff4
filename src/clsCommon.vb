Imports Microsoft.Win32

''' <summary>
''' ファイル・レジストリ・ユーザー設定の共通処理
''' </summary>
Public Module clsCommon
    ''' <summary>
    ''' コピー先フォルダを作成して上書きコピーする。失敗時はFalse
    ''' </summary>
    Public Function CopyFile(sourcePath As String, destPath As String) As Boolean
        Try
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(destPath))
            System.IO.File.Copy(sourcePath, destPath, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 削除に失敗した場合はretryCount回まで1秒待って再試行する
    ''' </summary>
    Public Function DeleteFile(filePath As String, Optional retryCount As Integer = 0) As Boolean
        For i As Integer = 0 To retryCount
            Try
                System.IO.File.Delete(filePath)
                Return True
            Catch ex As Exception
                If i < retryCount Then System.Threading.Thread.Sleep(1000)
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' ストア版Officeのデータフォルダがあればストア版
    ''' </summary>
    Public Function IsStoreOffice() As Boolean
        Return System.IO.Directory.Exists(clsMos.GetStoreFolderBasePath())
    End Function

    Public Sub SetRegValue(keyPath As String, valueName As String, value As Object, kind As RegistryValueKind)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(keyPath)
            key.SetValue(valueName, value, kind)
        End Using
    End Sub

    ''' <summary>
    ''' キーか値が無ければNothing
    ''' </summary>
    Public Function GetRegValue(keyPath As String, valueName As String) As Object
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath)
            If key Is Nothing Then Return Nothing
            Return key.GetValue(valueName)
        End Using
    End Function

    Public Sub DeleteRegValue(keyPath As String, valueName As String)
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
            If key IsNot Nothing Then key.DeleteValue(valueName, False)
        End Using
    End Sub

    Public Function GetRegKeyNames(keyPath As String) As String()
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath)
            If key Is Nothing Then Return New String() {}
            Return key.GetSubKeyNames()
        End Using
    End Function

    ''' <summary>
    ''' userSettings.xml のキー名の要素の値。ファイルかキーが無ければNothing
    ''' </summary>
    Public Function ReadUserSettingsXml(filePath As String, key As String) As Object
        Dim doc As System.Xml.XmlDocument = clsXml.LoadXml(filePath, False)
        If doc Is Nothing OrElse doc.DocumentElement Is Nothing OrElse doc.DocumentElement(key) Is Nothing Then Return Nothing
        Return doc.DocumentElement(key).InnerText
    End Function

    Public Sub WriteUserSettingsXml(filePath As String, key As String, value As Object)
        Dim doc As System.Xml.XmlDocument = clsXml.LoadXml(filePath, True)
        If doc.DocumentElement Is Nothing Then doc.AppendChild(doc.CreateElement("userSettings"))
        If doc.DocumentElement(key) Is Nothing Then doc.DocumentElement.AppendChild(doc.CreateElement(key))
        doc.DocumentElement(key).InnerText = CStr(value)
        doc.Save(filePath)
    End Sub
End Module
