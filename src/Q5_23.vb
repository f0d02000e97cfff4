' Checks a paragraph-spacing exercise. Mark finds the first paragraph that contains a given
' phrase, then inspects the paragraph properties in that paragraph's own WordOpenXML.
Imports log4net
Imports Microsoft.Office.Interop

''' <summary>
''' 1ページ目の文頭に施設や設備の管理・点検が自動で行えるソフトの機能を簡単にまとめた _
''' 「施設や設備の管理・点検が自動で行えるソフト」の解説動画がYoutubeにあるので紹介する。 _
''' という文章がありますが、その行に限り次のような書式のように行間が広がるように設定してください。
''' </summary>
''' <remarks></remarks>
Public Class Q5_23
    Inherits Q5_Pj5Base
    Dim logger As ILog = LogManager.GetLogger("LQ523")
    Protected Overrides Function Mark() As Boolean
        Dim ret As New clsResult()
        logger.Info("QE01")
        Try
            Dim d As Word.Document = _Word.App.ActiveDocument
            Dim ps As Word.Paragraphs = _Word.App.ActiveDocument.Paragraphs
            Dim xdocw As New Xml.XmlDocument()
            Dim nt As Xml.XmlNameTable = xdocw.NameTable
            Dim ns As New Xml.XmlNamespaceManager(nt)
            clsXml.AddNamespace(ns)
            Dim pIndex As Integer = 0
            For i As Integer = 1 To ps.Count
                ' Blank paragraphs and table end-of-cell marks, a CR followed by ChrW(7), are
                ' skipped.
                If Len(ps(i).Range.Text.Trim) > 0 AndAlso Not ps(i).Range.Text = vbCr & ChrW(7) Then
                    If clsOfficeQuest.IsInnerStr(ps(i).Range.Text, "「施設や設備の管") Then
                        pIndex = i
                        Exit For
                    End If
                End If
            Next

            ' If no paragraph matched, no result is added here.
            If pIndex >= 1 Then
                xdocw.LoadXml(ps(pIndex).Range.WordOpenXML)
                Dim nodeP As Xml.XmlNode = xdocw.SelectSingleNode("//w:p/w:pPr", ns)
                ' Passes only when w:spacing is the sole paragraph property, so any other direct
                ' paragraph formatting fails. A missing w:pPr leaves nodeP Nothing, and the
                ' resulting exception adds False.
                If nodeP.ChildNodes.Count = 1 AndAlso nodeP.ChildNodes(0).Name = "w:spacing" Then
                    ret.AddResult(True)
                Else
                    ret.AddResult(False)
                End If
            End If

            d.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            ret.AddResult(False)
        End Try
        logger.Info("QE02")
        Return ret.IsRight
    End Function

End Class
