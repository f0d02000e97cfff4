' Grades a picture caption and where it sits. The document's Open XML must contain a caption
' paragraph for picture 2 numbered by a SEQ field. The captioned text box must end lower than the
' picture that has the expected alternative text. The shape check runs only when the results so
' far are right; otherwise False is added. Exceptions add False.
Imports Microsoft.Office.Core

Public Class Q2_13
    Inherits Q2_Pj5Base
    Private logger As log4net.ILog
    Sub New()
        logger = log4net.LogManager.GetLogger("LQ213")
    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim res As New clsResult
        '処理内容表示
        logger.Info("QE01")
        Try
            With _Word.App.ActiveDocument

                Dim xmlDoc As New Xml.XmlDocument
                Dim nt As Xml.XmlNameTable = xmlDoc.NameTable
                Dim nsmgr As Xml.XmlNamespaceManager = New Xml.XmlNamespaceManager(nt)
                clsXml.AddNamespace(nsmgr)

                xmlDoc.LoadXml(.WordOpenXML)
                Dim nodes = xmlDoc.SelectNodes("//w:t", nsmgr)
                Dim existC As Boolean = False
                Dim existShapeIndex As Integer = 0
                Dim existTextboxIndex As Integer = 0
                For Each nodeElement As Xml.XmlNode In nodes

                    ' The grandparent of each w:t is normally its paragraph. Its InnerText
                    ' includes the field instruction when the SEQ field is stored as
                    ' instruction-text runs, so both spacing forms are accepted.
                    If nodeElement.ParentNode.ParentNode.InnerText = "写真  SEQ 写真 \* ARABIC 2清里倶楽部" OrElse nodeElement.ParentNode.ParentNode.InnerText = "写真  SEQ 写真 \* ARABIC 2 清里倶楽部" Then
                        Dim wd As String = nodeElement.ParentNode.ParentNode.InnerText.Replace("写真  SEQ ", "").Replace("\* ARABIC ", "")
                        existC = True
                    ElseIf nodeElement.ParentNode.ParentNode.InnerText = "写真 2清里倶楽部" OrElse nodeElement.ParentNode.ParentNode.InnerText = "写真 2 清里倶楽部" Then
                        If Not IsNothing(nodeElement.ParentNode.NextSibling) Then
                            If Not IsNothing(nodeElement.ParentNode.NextSibling.Attributes("w:instr")) Then
                                If nodeElement.ParentNode.NextSibling.Attributes("w:instr").Value = " SEQ 写真 \* ARABIC " Then
                                    existC = True
                                End If
                            End If
                        End If
                    End If

                    ' Only the first matching caption is scored. If none matches, no result is
                    ' added here.
                    If existC Then
                        res.AddResult(nodeElement.ParentNode.ParentNode.InnerText.Contains("2"))
                        Exit For
                    End If
                Next

                If res.IsRight Then
                    For i As Integer = 1 To .Shapes.Count
                        If .Shapes(i).Type = MsoShapeType.msoPicture Then
                            'ShapeがInline Shape入りの図の場合
                            If .Shapes(i).AlternativeText = "ゴルフ場のイメージ" Then
                                'Shapeを変数に入れる
                                existShapeIndex = i
                                Continue For
                            End If
                        End If
                        If .Shapes(i).Type = MsoShapeType.msoTextBox Then
                            ' テキストボックスを含むShapeの場合
                            If .Shapes(i).TextFrame.TextRange.Text <> "写真 2清里倶楽部" & vbCr Then
                                If .Shapes(i).TextFrame.TextRange.Text <> "写真 2 清里倶楽部" & vbCr Then
                                    If .Shapes(i).TextFrame.TextRange.Text <> "写真  SEQ 写真 \* ARABIC 2清里倶楽部" & vbCr Then
                                        If .Shapes(i).TextFrame.TextRange.Text <> "写真  SEQ 写真 \* ARABIC 2 清里倶楽部" & vbCr Then
                                            Continue For
                                        End If
                                    End If
                                End If
                            End If
                            existTextboxIndex = i
                        End If
                    Next
                    If existShapeIndex > 0 AndAlso existTextboxIndex > 0 Then
                        ' Bottom edges are compared: a picture at Top 100 with Height 150 ends at
                        ' 250, a box at Top 260 with Height 20 ends at 280, and 250 < 280 passes.
                        ' If several shapes match, the last index found is used.
                        Dim iTop As Single = .Shapes(existShapeIndex).Top + .Shapes(existShapeIndex).Height
                        Dim tTop As Single = .Shapes(existTextboxIndex).Top + .Shapes(existTextboxIndex).Height
                        res.AddResult(iTop < tTop)
                    Else
                        res.AddResult(False)
                    End If
                Else
                    res.AddResult(False)
                End If

                '1.ドキュメントを処理ロジックで実行後、操作を元に戻す
                .UndoClear()
            End With
        Catch ex As Exception
            logger.Warn("QE03")
            res.AddResult(False)
        End Try
        logger.Info("QE02")
        Return res.IsRight

    End Function

End Class
