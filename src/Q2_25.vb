' Grades a line-numbering task from the unpacked document.xml of the active document. Mark adds
' one result for each paragraph whose whole text is 知的財産権; it is true when the section ending just
' before that paragraph has no line numbering. It adds one result for each section that has line
' numbering and begins with a footer reference; it is true only when numbering restarts as
' continuous.
Imports WD = Microsoft.Office.Interop.Word

Public Class Q2_25
    Inherits Q2_Pj8Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ225")

    Public Sub New()
        MyBase.New()
    End Sub


    '採点処理（本体）　ture=>正解　false=>不正解
    Protected Overrides Function Mark() As Boolean

        '返却用結果クラス
        Dim clsRst As New clsResult

        logger.Info("QE01")
        Dim destPath As String = ""
        'WordXMLを展開
        Try
            Dim xmlDoc As New Xml.XmlDocument
            Dim style_xmlDoc As New Xml.XmlDocument
            Dim setting_xmlDoc As New Xml.XmlDocument
            Dim nt As Xml.XmlNameTable = xmlDoc.NameTable
            Dim nsmgr As New Xml.XmlNamespaceManager(nt)
            clsXml.AddNamespace(nsmgr)
            Dim wApp As WD.Application = _Word.App
            Dim doc As WD.Document = wApp.ActiveDocument

            destPath = IO.Path.Combine(Me.StudyCurrentFolderPath, "__" & doc.Name)
            If destPath.Length <= 0 Then
                Return False
            End If

            ' Reads the copy on disk under the "__"-prefixed folder, not the live document.
            xmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(destPath, "word\document.xml")))
            Dim nds As Xml.XmlNodeList = xmlDoc.SelectNodes("//w:p", nsmgr)


            ''タスク１：行番号を解除
            '段落３項目
            For Each x As Xml.XmlNode In nds
                ' If no paragraph has exactly this text, this check adds no result at all.
                If x.InnerText = "知的財産権" Then
                    ' The null-conditional chain yields Nothing when the preceding paragraph
                    ' carries no section break or no lnNumType, and that case counts as correct.
                    If Not (IsNothing(x.PreviousSibling?("w:pPr")?("w:sectPr")?("w:lnNumType"))) Then
                        clsRst.AddResult(False)
                    Else
                        clsRst.AddResult(True)
                    End If
                End If
            Next

            ''タスク2      セクション：行番号　"前のセクションと同じ"にチェックON
            Dim ndssect As Xml.XmlNodeList = xmlDoc.SelectNodes("//w:sectPr", nsmgr)
            'w:sectPr
            For Each x As Xml.XmlNode In ndssect
                If Not (IsNothing(x("w:lnNumType"))) Then
                    ' Sections with no lnNumType, or whose first child is not a footerReference,
                    ' add no result.
                    If x.FirstChild.Name = "w:footerReference" Then
                        ' A missing restart attribute counts as wrong; for example
                        ' w:restart="continuous" passes while "newPage" fails.
                        If Not (IsNothing(x("w:lnNumType").Attributes("w:restart"))) Then
                            clsRst.AddResult((x("w:lnNumType").Attributes("w:restart").Value = "continuous"))
                        Else
                            clsRst.AddResult(False)
                        End If
                    End If
                End If
            Next
            doc.UndoClear()

        Catch ex As Exception
            logger.Warn("QE03")
            clsRst.AddResult(False)
        End Try

        logger.Info("QE02")
        Return clsRst.IsRight
    End Function

End Class
