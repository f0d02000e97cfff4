''' <summary>
''' Scores a USERNAME field placed in a text box. It reads document.xml from the unpacked package in
''' a folder named __ plus the document name under StudyCurrentFolderPath. Every simple field inside
''' a text-box paragraph adds one result, which passes only when its instruction matches exactly,
''' spacing included.
''' </summary>
Public Class Q2_19
    Inherits Q2_Pj6Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ219") 'ロガー

    Protected Overrides Function Mark() As Boolean
        Dim clsResult As New clsResult() ' 第1引数に判定結果を入れる　
        Dim strFolderPath As String = ""

        logger.Info("QE01") '規定のログを出力。プロジェクト名（プロジェクトID) + テスト項目（試験カテゴリ + a）
        Try
            Dim objXmlDoc As New System.Xml.XmlDocument()
            Dim nsMgr As System.Xml.XmlNamespaceManager
            Dim xmlNs As System.Xml.XmlNameTable = objXmlDoc.NameTable
            ' 名前空間を持っているXML　対応
            nsMgr = New System.Xml.XmlNamespaceManager(xmlNs)
            Call clsXml.AddNamespace(nsMgr)

            Dim objDoc As Word.Document = _Word.App.ActiveDocument ' objDocReadOnly を ActiveDocument を置き換えている
            ' 準備
            strFolderPath = System.IO.Path.Combine(StudyCurrentFolderPath, "__" & objDoc.Name)
            If strFolderPath.Length <= 0 Then
                Return False
            End If
            objXmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(System.IO.Path.Combine(strFolderPath, "word\document.xml")))
            Dim objParagraphs As Word.Paragraphs = _Word.App.ActiveDocument.Paragraphs ' 段落オブジェクト取得

            ' 使う名前空間 ↓
            'xmlns:v="urn:schemas-microsoft-com:vml"

            ' 図形上の「USERNAME」フィールドを探す
            Dim xnListUserName As System.Xml.XmlNodeList = objXmlDoc.SelectNodes("//w:txbxContent/w:p/w:fldSimple", nsMgr)
            ' Only w:fldSimple elements directly under a text-box paragraph are found. A field
            ' written with separate field-character runs does not match, and when nothing matches
            ' no result is added.
            For Each elmXml As System.Xml.XmlNode In xnListUserName
                ' A fldSimple without a w:instr attribute raises here, and the catch then adds a
                ' failure.
                clsResult.AddResult(elmXml.Attributes("w:instr").Value = " USERNAME   \* MERGEFORMAT ")
            Next
            objDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            clsResult.AddResult(False)
        End Try

        logger.Info("QE02")
        Return clsResult.IsRight
    End Function

End Class
