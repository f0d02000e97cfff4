' Checks section 1's primary header in two ways. Through the live object model, its first
' paragraph must hold a single TITLE field. Through word\header1.xml, read from the folder named
' "__" plus the document name, some run must read セミナー資料.
Imports log4net
Imports Microsoft.Office.Interop

''' <summary>
''' 講座資料は印刷したときに全てのページにセミナー資料とヘッダーに表示されるように設定してください。
''' </summary>
''' <remarks></remarks>
Public Class Q5_22
    Inherits Q5_Pj7Base

    Dim logger As ILog = LogManager.GetLogger("LQ522")
    Protected Overrides Function Mark() As Boolean
        Dim ret As New clsResult()
        logger.Info("QE01")
        Dim outDir As String = ""
        Try
            Dim d As Word.Document = _Word.App.ActiveDocument
            Dim hf As Word.Range
            Dim sec As Word.Section = d.Sections(1)
            hf = sec.Headers(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).Range
            ' More than one field, or none, in the first header paragraph fails this check.
            If hf.Paragraphs(1).Range.Fields.Count = 1 Then
                ret.AddResult(sec.Headers(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).Range.Paragraphs(1).Range.Fields(1).Type = Word.WdFieldType.wdFieldTitle)
            Else
                ret.AddResult(False)
            End If

            Dim xdoc As New Xml.XmlDocument()
            Dim nt As Xml.XmlNameTable = xdoc.NameTable
            Dim ns As New Xml.XmlNamespaceManager(nt)
            clsXml.AddNamespace(ns)
            Dim flag As Boolean = False

            outDir = IO.Path.Combine(StudyCurrentFolderPath, "__" & _Word.App.ActiveDocument.Name)
            If outDir.Length <= 0 Then Return False

            xdoc.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(outDir, "word\header1.xml")))
            Dim nodes As Xml.XmlNodeList = xdoc.SelectNodes("//w:hdr", ns)
            Dim nodeTs As Xml.XmlNodeList = xdoc.SelectNodes("//w:p/w:r", ns)

            ' A nonzero run count is treated as True. With no runs in the XML, the live header's
            ' first paragraph is compared instead, and its text must end with the paragraph mark
            ' vbCr.
            If nodeTs.Count Then
                For Each t As Xml.XmlNode In nodeTs
                    ' Runs are compared after trimming, and one matching run anywhere in the
                    ' header file is enough.
                    If t.InnerText.Trim = "セミナー資料" Then
                        flag = True
                        Exit For
                    End If
                Next
            Else
                If hf.Paragraphs(1).Range.Text = "セミナー資料" & vbCr Then
                    flag = True
                End If
            End If

            ret.AddResult(flag)


            d.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            ret.AddResult(False)
        End Try
        logger.Info("QE02")
        Return ret.IsRight
    End Function

End Class
