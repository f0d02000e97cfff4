' Grades a macro task by reading both the live document and an extracted package folder, named
' with a double-underscore prefix, in the study folder. It records, in order: that macro recording
' has stopped; that the package's vbaData.xml mentions the expected macro and the NewMacros
' module's fourth line is the expected comment; and that the title run carries a double underline
' and pct15 shading. A failed macro check jumps past the formatting check, so only two results are
' recorded in that case.
Imports System.IO
Imports System.Xml
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Public Class Q5_09
    Inherits Q5_Pj4Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ509")

    Protected Overrides Function Mark() As Boolean
        'QE01 = {0}
        Dim ret As New clsResult()

        logger.Info("QE01")
        Dim filePath As String = ""

        logger.Info("QE01")


        Try
            Dim doc As Document = _Word.App.ActiveDocument
            Dim parCount As Integer = doc.Paragraphs.Count

            Dim oXml As New XmlDocument
            Dim oNameTable As XmlNameTable = oXml.NameTable
            Dim oNsMgr As New XmlNamespaceManager(oNameTable)
            clsXml.AddNamespace(oNsMgr)
            ' filePath names a folder, not a file: word\vbaData.xml and word\document.xml are both
            ' read from beneath it.
            filePath = System.IO.Path.Combine(StudyCurrentFolderPath, "__" & doc.Name)
            If filePath.Length <= 0 Then
                Return False
            End If

            ''''#[解答]###########################################################################################

            ret.AddResult(Not _Word.IsMacroRecording)

            ' Registers the wne prefix in addition to the prefixes added by clsXml.
            oNsMgr.AddNamespace("wne", "http://schemas.microsoft.com/office/word/2006/wordml")
            oXml.LoadXml(My.Computer.FileSystem.ReadAllText(Path.Combine(filePath, "word\vbaData.xml")))

            Dim macros As New List(Of String)
            ' The last component whose code module is named NewMacros supplies the line list; with
            ' none, macros stays empty, indexing it throws, and the catch records a failure.
            For i As Integer = 1 To doc.VBProject.VBComponents.Count
                If doc.VBProject.VBComponents.Item(i).CodeModule.Name = "NewMacros" Then
                    macros = Me.GetMacroCodeList(doc.VBProject.VBComponents.Item(i).CodeModule)
                End If
            Next
            ' ChildNodes(1) is the second top-level node of vbaData.xml, and macros(3) is the
            ' fourth entry returned by GetMacroCodeList; both conditions must hold.
            If oXml.ChildNodes(1).InnerXml.Contains("文字強調") AndAlso macros(3) = "' 網かけと二重下線を設定" Then
                ret.AddResult(True)
            Else
                ret.AddResult(False)
                GoTo MYEND
            End If
            oXml.LoadXml(My.Computer.FileSystem.ReadAllText(Path.Combine(filePath, "word\document.xml")))
            Dim tmpNodeList As XmlNodeList = oXml.SelectNodes("//w:body/w:p/w:r", oNsMgr)

            ''''#[STEP1]###########################################################################################
            'STEP1-1 = {0}
            'STEP1-2 = {0}
            Dim isApplyStyle As Boolean = False
            ' A run whose text equals the title passes when its run properties set underline to
            ' double and shading to pct15; a matching run that lacks w:rPr, w:u or w:shd throws
            ' and is caught as a failure.
            For Each oMyNode As XmlNode In tmpNodeList
                If Not (IsNothing(oMyNode("w:t"))) AndAlso oMyNode("w:t").InnerText = "参加登録フォーム" Then
                    If oMyNode("w:rPr")("w:u").Attributes("w:val").Value = "double" Then
                        If oMyNode("w:rPr")("w:shd").Attributes("w:val").Value = "pct15" Then
                            isApplyStyle = True
                        End If
                    End If
                End If
            Next
            ' Any single matching run is enough for this result.
            ret.AddResult(isApplyStyle)

MYEND:
        Catch ex As Exception
            logger.Warn("QE03")
            ' Any error, including a missing package folder or XML file, records a failed check.
            ret.AddResult(False)
        End Try

        'QE02 = {0}
        logger.Info("QE02")
        Return ret.IsRight
    End Function

End Class
