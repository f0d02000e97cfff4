' Marks whether the paragraph naming ドゥラメンテ元住吉 starts on a new page. Mark finds the first
' non-blank paragraph of the active document containing that name. It loads only that paragraph's
' WordOpenXML and passes if its paragraph properties hold a pageBreakBefore element.
Imports Microsoft.Office.Interop

Public Class Q3_03
    Inherits Q3_Pj1Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ303") 'ロガーの取得

    Protected Overrides Function Mark() As Boolean
        Dim clsResult As New clsResult
        logger.Info("QE01") '採点開始
        Try
            Dim doc As Word.Document = _Word.App.ActiveDocument
            Dim docParas As Word.Paragraphs = _Word.App.ActiveDocument.Paragraphs

            Dim xmlDoc As New System.Xml.XmlDocument()
            Dim xmlNameTable As System.Xml.XmlNameTable = xmlDoc.NameTable
            Dim xmlNamespaceManager As New System.Xml.XmlNamespaceManager(xmlNameTable)

            '必要な名前空間を追加
            clsXml.AddNamespace(xmlNamespaceManager)

            '開始段落検索
            Dim nStart As Integer = 0
            ' Paragraphs are 1-based. Blank paragraphs and end-of-cell marks (carriage return plus
            ' Chr(7)) are skipped, and the first match wins.
            For iPara As Integer = 1 To docParas.Count
                Dim targetPara = docParas.Item(iPara)
                If Len(targetPara.Range.Text.Trim()) > 0 AndAlso targetPara.Range.Text <> vbCr & Chr(7) Then
                    If clsOfficeQuest.IsInnerStr(targetPara.Range.Text, "ドゥラメンテ元住吉") = True Then
                        nStart = iPara
                        Exit For
                    End If
                End If
            Next

            ' nStart stays 0 when no paragraph contains the name, which records a failed result.
            If nStart >= 1 Then
                xmlDoc.LoadXml(docParas.Item(nStart).Range.WordOpenXML)
                '確認
                Dim oDomNode As System.Xml.XmlNode = xmlDoc.SelectSingleNode("//w:p/w:pPr", xmlNamespaceManager)
                ' pageBreakBefore must be a child of w:pPr. If w:pPr is missing, the
                ' exception marks the task wrong.
                clsResult.AddResult(Not IsNothing(oDomNode("w:pageBreakBefore")))
            Else
                clsResult.AddResult(False)
            End If

            ' Clears the active document's undo history after reading it.
            doc.UndoClear()

        Catch ex As Exception
            logger.Warn("QE03") '想定外のエラー
            clsResult.AddResult(False)
        End Try
        logger.Info("QE02") '採点終了

        Return clsResult.IsRight

    End Function
End Class
