' Checks the date content control the learner inserted by reading word\document.xml from an
' unpacked copy of the active document: a folder named "__" plus the document name under the
' current study folder. The check finds the body run whose trimmed text is 今月のおすすめ（ and expects a
' w:sdt right after it. That control must use format M月, language ja-JP, dateTime storage and the
' Japanese calendar.
Imports System.IO
Imports Microsoft.Office.Interop
Imports MOS365.clsCommon
Imports MOS365.clsMos
Imports MOS365.clsMosBase
Imports MOS365.clsXml


Public Class Q4_23
    Inherits Q4_Pj8Base
    Private logger As log4net.ILog

    Sub New()
        logger = log4net.LogManager.GetLogger("LQ423")
    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim result = New clsResult()
        logger.Info("QE01")
        Try
            Dim doc As Microsoft.Office.Interop.Word.Document = _Word.App.ActiveDocument
            Dim xmlPath = Path.Combine(StudyCurrentFolderPath, "__" & doc.Name)
            If (xmlPath.Length <= 0) Then Return False
            Dim xmlPath2 = Path.Combine(xmlPath, "word\document.xml")

            Dim xmlDoc = New Xml.XmlDocument()
            Dim xnt = xmlDoc.NameTable
            Dim xns = New Xml.XmlNamespaceManager(xnt)
            AddNamespace(xns)

            xmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(xmlPath2))
            ' Only runs directly under body paragraphs are scanned; each matching run adds four
            ' checks, or one fail when no w:sdt follows it.
            Dim nodeList = xmlDoc.SelectNodes("//w:body/w:p/w:r", xns)

            For Each n As Xml.XmlNode In nodeList
                If n.InnerText.Trim = "今月のおすすめ（" Then
                    If n.NextSibling.Name = "w:sdt" Then
                        Dim nx = n.NextSibling
                        ' A missing child element makes the XmlNode indexer return Nothing, and
                        ' the resulting exception is caught below as a fail.
                        result.AddResult(nx("w:sdtPr")("w:date")("w:dateFormat").Attributes("w:val").Value = "M月")
                        result.AddResult(nx("w:sdtPr")("w:date")("w:lid").Attributes("w:val").Value = "ja-JP")
                        result.AddResult(nx("w:sdtPr")("w:date")("w:storeMappedDataAs").Attributes("w:val").Value = "dateTime")
                        result.AddResult(nx("w:sdtPr")("w:date")("w:calendar").Attributes("w:val").Value = "japan")
                    Else
                        result.AddResult(False)
                    End If
                End If
            Next
            doc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            result.AddResult(False)
        End Try
        logger.Info("QE02")
        Return result.IsRight
    End Function
End Class
