' Checks a Word document in which two product-name paragraphs must carry a bullet and the
' paragraphs after them must not. Mark finds each name's paragraph through the live Word object
' model and tests its font, alignment and list settings. It then calls ChkDanrakuKigou to scan a
' document.xml file for level-0 numbering, and finally counts whole w:t text nodes in the open
' document's WordOpenXML. Every check goes into one clsResult, any exception adds False, and Mark
' returns that object's IsRight.
Imports log4net
Imports Microsoft.Office.Interop

''' <summary>
''' ページ設定はあらかじめ設定されています。
''' 1ページ目の説明の文頭にあるプレーンホール・ライ麦ロールは、段落番号を利用し、おなじインデント位置、行頭は「・」 (なかぐろ）にしてください。それ以降は利用しないでください。
''' </summary>
''' <remarks></remarks>
Public Class Q5_17
    Inherits Q5_Pj6Base

    Dim logger As ILog = LogManager.GetLogger("LQ517")
    Protected Overrides Function Mark() As Boolean
        Dim ret As New clsResult()
        logger.Info("QE01")
        Try
            Dim d As Word.Document = _Word.App.ActiveDocument
            Dim ps As Word.Paragraphs = d.Paragraphs
            Dim pIndex As Integer = 0

            ' Stops at the first paragraph that matches the name under CompStr, so later matches
            ' are ignored.
            For i As Integer = 1 To ps.Count
                If clsOfficeQuest.CompStr(ps(i).Range.Text, "プレーンロール") Then
                    pIndex = i
                End If
                If Not pIndex = 0 Then Exit For
            Next

            If pIndex = 0 Then
                ret.AddResult(False)
            End If

            If pIndex > 0 Then
                ret.AddResult(ps(pIndex).Range.Font.Underline = Word.WdUnderline.wdUnderlineNone)
                ret.AddResult(ps(pIndex).Range.Font.Size = 10.5)
                ret.AddResult(ps(pIndex).Range.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphJustify)
                ' The list string must be exactly ChrW(&HF06E), so a bullet list that uses another
                ' symbol fails here even when the ListType test below passes.
                If Not ps(pIndex).Range.ListFormat.ListString = ChrW(&HF06E) Then
                    ret.AddResult(False)
                End If
                If Not ps(pIndex).Range.ListFormat.ListType = Word.WdListType.wdListBullet Then
                    ret.AddResult(False)
                End If
            Else
                ret.AddResult(False)
            End If

            ' The search starts at the first name's paragraph, so the second name is accepted only
            ' at or after it; if nothing matches, pIndex keeps its earlier value.
            For i As Integer = pIndex To ps.Count
                If clsOfficeQuest.CompStr(ps(i).Range.Text, "ライ麦ロール") Then
                    pIndex = i
                    Exit For
                End If
            Next

            If pIndex > 0 Then
                ret.AddResult(ps(pIndex).Range.Font.Underline = Word.WdUnderline.wdUnderlineNone)
                ret.AddResult(ps(pIndex).Range.Font.Size = 10.5)
                If Not ps(pIndex).Range.ListFormat.ListString = ChrW(&HF06E) Then
                    ret.AddResult(False)
                End If
                If Not ps(pIndex).Range.ListFormat.ListType = Word.WdListType.wdListBullet Then
                    ret.AddResult(False)
                End If
                ' The paragraph right after the second name must not show the same list string, so
                ' the bullet has to stop there.
                If ps(pIndex + 1).Range.ListFormat.ListString = ChrW(&HF06E) Then
                    ret.AddResult(False)
                End If
            Else
                ret.AddResult(False)
            End If


            ret.AddResult(ChkDanrakuKigou())

            Dim xdocw As New Xml.XmlDocument()
            Dim nt As Xml.XmlNameTable = xdocw.NameTable
            Dim ns As New Xml.XmlNamespaceManager(nt)
            clsXml.AddNamespace(ns)

            xdocw.LoadXml(d.WordOpenXML)
            Dim nodeTs As Xml.XmlNodeList = xdocw.SelectNodes("//w:t", ns)

            Dim iPlain As Integer = 0
            Dim iRai As Integer = 0

            ' Each name must be the whole text of exactly one w:t node; a name split across runs,
            ' or present twice as its own run, makes its count differ from 1.
            For Each t As Xml.XmlNode In nodeTs
                If t.InnerText = "プレーンロール" Then
                    iPlain += 1
                ElseIf t.InnerText = "ライ麦ロール" Then
                    iRai += 1
                End If
            Next

            ret.AddResult(iPlain = 1 AndAlso iRai = 1)

            d.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            ret.AddResult(False)
        End Try
        logger.Info("QE02")
        Return ret.IsRight
    End Function

    ''' <summary>
    ''' Returns False as soon as any body paragraph has level-0 numbering with numId 10, 2 or 3. A
    ''' numPr that lacks ilvl or numId raises an exception, and so does a read or parse failure; the
    ''' Catch turns each of these into False.
    ''' </summary>
    Private Function ChkDanrakuKigou() As Boolean
        Dim chk As Boolean = False
        Dim outDir As String = ""

        Try
            Dim xdoc As New Xml.XmlDocument()
            Dim nt As Xml.XmlNameTable = xdoc.NameTable
            Dim ns As New Xml.XmlNamespaceManager(nt)
            clsXml.AddNamespace(ns)

            ' document.xml is read from a folder named "__" plus the active document's name under
            ' StudyCurrentFolderPath, not from the open document in memory.
            outDir = IO.Path.Combine(StudyCurrentFolderPath, "__" & _Word.App.ActiveDocument.Name)
            If outDir.Length <= 0 Then Return False

            xdoc.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(outDir, "word\document.xml")))
            Dim nodes As Xml.XmlNodeList = xdoc.SelectNodes("//w:document/w:body/w:p", ns)

            chk = True
            For Each node As Xml.XmlNode In nodes
                If Not IsNothing(node("w:pPr")) AndAlso
                    Not IsNothing(node("w:pPr")("w:numPr")) AndAlso
                    node("w:pPr")("w:numPr")("w:ilvl").Attributes("w:val").Value = "0" Then
                    If node("w:pPr")("w:numPr")("w:numId").Attributes("w:val").Value = "10" OrElse
                        node("w:pPr")("w:numPr")("w:numId").Attributes("w:val").Value = "2" OrElse
                        node("w:pPr")("w:numPr")("w:numId").Attributes("w:val").Value = "3" Then
                        chk = False
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            chk = False
        End Try

        Return chk
    End Function

End Class
