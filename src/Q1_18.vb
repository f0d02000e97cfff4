Imports MOS365.MOSGlobal
Imports System.Windows.Forms
Imports System.IO

Public Class Q1_18
    Inherits Q1_Pj5Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ118")
    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        logger.Info("QE01")

        Try
            Dim wdApp = _Word.App
            Dim aDoc = wdApp.ActiveDocument

            Dim aPs = _Word.App.ActiveDocument.Paragraphs
            Dim pCount As Integer = 0
            Dim index As Integer = 0
            For i As Integer = 1 To aPs.Count
                ' Empty paragraphs and table end-of-cell marks (CR plus Chr(7)) are skipped. The
                ' first matching paragraph is passed over and the second one's index is kept; with
                ' fewer than two matches, index stays 0 and a False result is added.
                If Len(aPs.Item(i).Range.Text.Trim()) > 0 AndAlso aPs(i).Range.Text <> vbCr & Chr(7) AndAlso IsInnerStr(aPs(i).Range.Text, "第3章　落雷や停電からの保護") Then
                    If pCount = 1 Then
                        index = i
                        Exit For
                    End If
                    pCount = pCount + 1
                End If
            Next
            If index > 0 Then
                ' Word reports False as 0, so this requires the paragraph itself not to set the
                ' break.
                result.AddResult(aPs(index).PageBreakBefore = 0)
            Else
                result.AddResult(False)
            End If

            Dim unzipFilePath As String = ""
            Dim wXmlDoc As New Xml.XmlDocument
            ' This load of WordOpenXML is replaced below by the styles part of the unpacked
            ' document.
            wXmlDoc.LoadXml(aDoc.WordOpenXML)
            Dim nt As Xml.XmlNameTable = wXmlDoc.NameTable
            Dim nsmgr As New Xml.XmlNamespaceManager(nt)
            AddNamespace(nsmgr)

            unzipFilePath = IO.Path.Combine(StudyCurrentFolderPath, "__" & aDoc.Name)
            If unzipFilePath.Length > 0 Then
                ' styles.xml is read from the "__"-prefixed unpacked folder; if it is missing,
                ' reading throws and the catch adds False.
                Dim documentFilePath As String() = {IO.Path.Combine(unzipFilePath, "word\styles.xml")}
                wXmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(documentFilePath(0)))

                Dim styleNodes As Xml.XmlNodeList = wXmlDoc.SelectNodes("//w:style", nsmgr)
                For Each style As Xml.XmlNode In styleNodes
                    ' Only the first style named "heading 1" is checked. If it has no w:pPr, the
                    ' chained lookup throws, which the catch turns into False. If no such style
                    ' exists, no result is added for it.
                    If style("w:name").Attributes("w:val").Value = "heading 1" Then
                        result.AddResult(Not IsNothing(style("w:pPr")("w:pageBreakBefore")))
                        Exit For
                    End If
                Next
            End If

            aDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            result.AddResult(False)
        End Try
        logger.Info("QE02")
        Return result.IsRight
    End Function
End Class
