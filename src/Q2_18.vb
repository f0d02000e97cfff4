' Scores an inserted caption by reading the document's Word Open XML and its inline shapes. A w:t
' node passes when its grandparent's full text equals the caption in one of four forms. The forms
' vary in whether a space precedes the label and whether the SEQ field code text is included.
' After such a match, the first inline picture must end where the caption text begins in the
' document text. Any exception logs QE03 and adds a failing result.
Imports System.Xml
Public Class Q2_18
    Inherits Q2_Pj6Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ218") 'ロガー

    Protected Overrides Function Mark() As Boolean
        Dim clsResult As New clsResult() ' 第1引数に判定結果を入れる　
        logger.Info("QE01") '規定のログを出力。プロジェクト名（プロジェクトID) + テスト項目（試験カテゴリ + a）
        Try
            Dim objDoc As Word.Document = _Word.App.ActiveDocument ' objDocReadOnly を ActiveDocument を置き換えている
            Dim nsmgr As XmlNamespaceManager
            Dim xnList As XmlNodeList

            Dim xmlDoc As New XmlDocument()
            Dim xmlNs As XmlNameTable = xmlDoc.NameTable()

            ' 名前空間を持っているXML　対応
            nsmgr = New XmlNamespaceManager(xmlNs)
            Call clsXml.AddNamespace(nsmgr)

            ' WordOpenXML returns the whole document as one XML string, so the w prefix must be
            ' registered by clsXml.AddNamespace before //w:t can match.
            xmlDoc.LoadXml(objDoc.WordOpenXML)
            xnList = xmlDoc.SelectNodes("//w:t", nsmgr)
            'w:drawing
            Dim bRtn As Boolean = False
            Dim FG_TEX As String = ""
            ' InnerText joins all descendant text, so a caption built with a SEQ field yields the
            ' form containing the field code. FG_TEX keeps the plain form used for the position
            ' check.
            For Each eachNode As XmlNode In xnList
                If eachNode.ParentNode.ParentNode.InnerText = "Figure 1バスケットボール" OrElse
                eachNode.ParentNode.ParentNode.InnerText = "Figure  SEQ Figure \* ARABIC 1バスケットボール" Then
                    FG_TEX = "Figure 1バスケットボール"
                    bRtn = True
                End If
                If eachNode.ParentNode.ParentNode.InnerText = "Figure 1 バスケットボール" OrElse
                eachNode.ParentNode.ParentNode.InnerText = "Figure  SEQ Figure \* ARABIC 1 バスケットボール" Then
                    FG_TEX = "Figure 1 バスケットボール"
                    bRtn = True
                End If
                If bRtn Then
                    Dim strText As String = eachNode.ParentNode.ParentNode.InnerText
                    clsResult.AddResult(True)
                    Exit For
                End If
            Next

            ' The picture's Range.End must equal the 0-based index of FG_TEX in the document text.
            ' When the document has no inline picture, no further result is added.
            If clsResult.IsRight Then
                Dim pos As Integer = 0
                For i = 1 To objDoc.InlineShapes.Count
                    If objDoc.InlineShapes(i).Type = Word.WdInlineShapeType.wdInlineShapePicture Then
                        pos = i
                        Exit For
                    End If
                Next
                If pos > 0 Then
                    clsResult.AddResult(objDoc.InlineShapes(pos).Range.End = objDoc.Range().Text.IndexOf(FG_TEX))
                End If

                'Q2-18_Figure 1バスケットボール'
            Else
                clsResult.AddResult(False)
            End If


            objDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            clsResult.AddResult(False)
        End Try

        logger.Info("QE02")
        Return clsResult.IsRight
    End Function
End Class
