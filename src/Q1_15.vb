' Grades the active document by its run-level character style references. Mark loads the
' document's WordOpenXML and writes the document out through WriteWordXML. It returns False at
' once if that gives an empty path. It then scans the rStyle node of every run in the body
' paragraphs, counting matches and failing on a disallowed one.
Imports MOS365.MOSGlobal
Imports System.Windows.Forms
Imports System.IO


Public Class Q1_15
    Inherits Q1_Pj5Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ115")
    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        logger.Info("QE01")

        Try
            Dim wXmlDoc As New Xml.XmlDocument
            Dim nt As Xml.XmlNameTable = wXmlDoc.NameTable
            Dim nsmgr As New Xml.XmlNamespaceManager(nt)
            Dim xDoc As New Xml.XmlDocument
            wXmlDoc.LoadXml(_Word.App.ActiveDocument.WordOpenXML)

            Dim wdApp = _Word.App
            Dim aDoc = wdApp.ActiveDocument
            Dim directoryPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
            Dim docPath As String = IO.Path.Combine(directoryPath, aDoc.Name)
            Dim unzipFilePath As String = WriteWordXML(IO.Path.Combine(StudyCurrentFolderPath, aDoc.Name))
            Dim unzipAFolderPath As String = IO.Path.Combine(StudyCurrentFolderPath, "__" & aDoc.Name)
            ' Returns directly, without adding any result, when WriteWordXML gives no path.
            If unzipFilePath.Length <= 0 Then
                Return False
            End If
            AddNamespace(nsmgr)
            ' Only runs in paragraphs directly under the body are matched; runs inside tables or
            ' other containers fall outside this path.
            Dim ruleNodes As Xml.XmlNodeList = wXmlDoc.SelectNodes("//w:body/w:p/w:r/w:rPr/w:rStyle", nsmgr)
            Dim ruleNodeCount As Integer = 0
            For Each r As Xml.XmlNode In ruleNodes
                ' A substring test on the whole outer XML of the node, so "25" anywhere in it
                ' counts.
                If r.OuterXml.Contains("25") Then
                    ruleNodeCount = ruleNodeCount + 1
                End If
                ' The first node containing "ad" adds False and ends the scan, so nodes after it
                ' are not counted.
                If r.OuterXml.Contains("ad") Then
                    result.AddResult(False)
                    Exit For
                End If
            Next
            ' At least three matching nodes are required.
            result.AddResult(ruleNodeCount >= 3)
        Catch ex As Exception
            logger.Warn("QE03")
            result.AddResult(False)
        End Try
        logger.Info("QE02")
        Return result.IsRight
    End Function
End Class
