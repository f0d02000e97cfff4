' Grades the use of character styles in the active document through its flat Open XML. Mark adds
' one result per body run that has a character-style reference, true when that reference's XML
' contains af; a document with no styled runs adds no result.
Imports System.IO
Imports System.Xml
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Public Class Q5_13
    Inherits Q5_Pj5Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ513")

    Protected Overrides Function Mark() As Boolean
        'QE01 = {0}
        Dim ret As New clsResult()

        logger.Info("QE01")

        'main
        Try
            Dim xdoc As New XmlDocument()
            Dim nt As XmlNameTable = xdoc.NameTable
            Dim nsmgr As New XmlNamespaceManager(nt)
            xdoc.LoadXml(_Word.App.ActiveDocument.WordOpenXML)
            Dim activeDoc As Document = _Word.App.ActiveDocument


            Dim filePath As String = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName), activeDoc.Name)

            Dim filePath2 As String = Path.Combine(StudyCurrentFolderPath, "__" & activeDoc.Name)
            If filePath2.Length <= 0 Then
                Return False
            End If
            ' The prefixes are registered before the w: query below, because the manager is used
            ' only by SelectNodes.
            clsXml.AddNamespace(nsmgr)

            Dim xNodeList As System.Xml.XmlNodeList = xdoc.SelectNodes("//w:body/w:p/w:r/w:rPr/w:rStyle", nsmgr)

            ' Every styled body run must pass; for example, three styled runs give three results,
            ' and any one of them without af adds a false.
            For Each Row As XmlNode In xNodeList
                If Row.OuterXml.Contains("af") Then
                    ret.AddResult(True)
                Else
                    ret.AddResult(False)
                End If
            Next

        Catch ex As Exception
            logger.Warn("QE03")
            ' An error adds one false alongside any results already recorded.
            ret.AddResult(False)
        End Try

        'QE02 = {0}
        logger.Info("QE02")
        Return ret.IsRight
    End Function
End Class
