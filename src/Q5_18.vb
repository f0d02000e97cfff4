' Checks a Word document for a table of figures built from a caption. When the document has at
' least one table of figures, Mark tests the local style named 図表目次, then the first table's
' settings and the exact text of its first entry. Only if all of that passed does it scan the
' WordOpenXML text nodes that follow a given heading.
Imports log4net
Imports Microsoft.Office.Interop

''' <summary>
''' 1ページ目の商品一覧のグラフの説明に「図1」という図表番号を使い、図表目次を自動作成してください。
''' 図は画像を挿入して文頭に「図1」が表示された状態で利用してください。
''' </summary>
''' <remarks></remarks>
Public Class Q5_18
    Inherits Q5_Pj6Base

    Dim logger As ILog = LogManager.GetLogger("LQ518")
    Protected Overrides Function Mark() As Boolean
        Dim ret As New clsResult()
        logger.Info("QE01")
        Try
            Dim d As Word.Document = _Word.App.ActiveDocument
            Dim tof As Word.TablesOfFigures

            If d.TablesOfFigures.Count >= 1 Then
                tof = d.TablesOfFigures
                ' Styles are matched by local name, and if no style has that name, no style checks
                ' are added at all.
                For Each style As Word.Style In _Word.App.ActiveDocument.Styles
                    Dim stName As String = style.NameLocal
                    If stName = "図表目次" Then
                        ret.AddResult(style.Font.Color = Word.WdColor.wdColorAutomatic)
                        ret.AddResult(style.Font.Bold = 0)
                        ret.AddResult(style.Font.Italic = 0)
                        ret.AddResult(style.Font.Size = 10)
                        Exit For
                    End If
                Next

                Dim newText As String = d.TablesOfFigures(1).Range.Sentences(1).Text
                ret.AddResult(d.TablesOfFigures.Count = 1)
                ret.AddResult(d.TablesOfFigures(1).UseHeadingStyles = False)
                ret.AddResult(d.TablesOfFigures(1).TabLeader = Word.WdTabLeader.wdTabLeaderDots)
                ' The first sentence must match character for character, including the tab, the
                ' page number 1 and the closing CR.
                ret.AddResult(d.TablesOfFigures(1).Range.Sentences(1).Text = "図 1ブーランジェリー城川「ビーフコロッケサンド」" & Microsoft.VisualBasic.vbTab & "1" & Microsoft.VisualBasic.vbCr)


            Else
                ret.AddResult(False)
            End If

            ' Gating on IsRight skips the XML pass once any earlier check has failed.
            If ret.IsRight Then
                Dim xdocw As New Xml.XmlDocument()
                Dim nt As Xml.XmlNameTable = xdocw.NameTable
                Dim ns As New Xml.XmlNamespaceManager(nt)
                clsXml.AddNamespace(ns)

                xdocw.LoadXml(d.WordOpenXML)
                Dim nodeTs As Xml.XmlNodeList = xdocw.SelectNodes("//w:t", ns)

                ' Every w:t equal to 企画商品一覧 must be followed at once by a w:t reading 図. If it is
                ' the last w:t, nodeTs(n + 1) is Nothing, and the exception that follows adds
                ' False.
                For n As Integer = 0 To nodeTs.Count - 1
                    If nodeTs(n).InnerText = "企画商品一覧" Then
                        If nodeTs(n + 1).InnerText = "図" Then
                            ret.AddResult(True)
                        Else
                            ret.AddResult(False)
                        End If
                    End If
                Next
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
