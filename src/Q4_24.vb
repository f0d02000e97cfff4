' Checks a figure caption and where it sits next to its picture. The flat WordOpenXML of the
' active document is searched for the paragraph whose text, including the SEQ field code, reads 図
' 3「スイートポテトパイ」カット530円, with or without a space after the number. The field code is stripped from
' that text to give strTextCaption. If this passes, the first inline picture whose alternative
' text is スイートポテトパイ must end at the caption's position in the document text plus a fixed 41.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports MOS365.clsCommon
Imports MOS365.clsMos
Imports MOS365.clsMosBase
Imports MOS365.clsXml


Public Class Q4_24
    Inherits Q4_Pj8Base
    Private logger As log4net.ILog

    Sub New()
        logger = log4net.LogManager.GetLogger("LQ424")
    End Sub

    Dim _iCheckTable As Integer

    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        logger.Info("QE01")
        Try
            Dim doc As Document = _Word.App.ActiveDocument

            Dim xmlDoc As New Xml.XmlDocument
            Dim xnt = xmlDoc.NameTable
            Dim xns = New Xml.XmlNamespaceManager(xnt)
            AddNamespace(xns)
            xmlDoc.LoadXml(doc.WordOpenXML)
            Dim nods = xmlDoc.SelectNodes("//w:t", xns)
            Dim check As Boolean = False
            Dim strTextCaption As String = ""
            For Each node As Xml.XmlNode In nods
                ' ParentNode.ParentNode climbs from w:t through its run to the paragraph, whose
                ' InnerText also includes the field instruction text.
                If node.ParentNode.ParentNode.InnerText = "図  SEQ 図 \* ARABIC 3「スイートポテトパイ」カット530円" OrElse
                        node.ParentNode.ParentNode.InnerText = "図  SEQ 図 \* ARABIC 3 「スイートポテトパイ」カット530円" Then
                    ' Example: "図  SEQ 図 \* ARABIC 3「スイートポテトパイ」カット530円" loses "図  SEQ " and then
                    ' "\* ARABIC ", leaving "図 3「スイートポテトパイ」カット530円" to search for in the document
                    ' text.
                    strTextCaption = node.ParentNode.ParentNode.InnerText.Replace("図  SEQ ", "").Replace("\* ARABIC ", "")
                    check = True
                End If
                ' After the first match the paragraph is checked for "3" and the loop stops.
                If check Then
                    result.AddResult(node.ParentNode.ParentNode.InnerText.Contains("3"))
                    Exit For
                End If
            Next

            If result.IsRight Then
                Dim iPicIndex As Integer = 0
                For im As Integer = 1 To doc.InlineShapes.Count
                    ' Only picture-type inline shapes are considered, and the first one with the
                    ' matching alternative text is used.
                    If doc.InlineShapes(im).Type = WdInlineShapeType.wdInlineShapePicture Then
                        If doc.InlineShapes(im).AlternativeText = "スイートポテトパイ" Then
                            iPicIndex = im
                            Exit For
                        End If
                    End If
                Next
                If iPicIndex > 0 Then
                    ' If IndexOf finds nothing it returns -1, which shifts the expected end
                    ' position so the comparison fails.
                    result.AddResult(doc.InlineShapes(iPicIndex).Range.End = doc.Range.Text.IndexOf(strTextCaption) + 41)
                Else
                    result.AddResult(False)
                End If
            Else
                result.AddResult(False)
            End If

            doc.UndoClear()
        Catch ex As Exception
            result.AddResult(False)
        End Try
        Return result.IsRight
    End Function
End Class
