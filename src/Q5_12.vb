' Grades a field task by reading word\document.xml from the extracted package folder for the
' active document. Mark scans paragraphs for an AUTHOR field with an uppercase format switch,
' followed by the expected text, and adds one result only when it finds them.
Imports System.IO
Imports System.Xml
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Public Class Q5_12
    Inherits Q5_Pj5Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ512")

    Protected Overrides Function Mark() As Boolean
        'QE01 = {0}
        Dim ret As New clsResult()
        Dim filePath As String = ""

        logger.Info("QE01")

        'main
        Try
            Dim xdoc As New XmlDocument()
            Dim nt As XmlNameTable = xdoc.NameTable
            Dim nsmgr As New XmlNamespaceManager(nt)
            clsXml.AddNamespace(nsmgr)
            Dim activeDoc As Document = _Word.App.ActiveDocument
            filePath = System.IO.Path.Combine(StudyCurrentFolderPath, "__" & activeDoc.Name)
            If filePath.Length <= 0 Then
                Return False
            End If


            xdoc.LoadXml(My.Computer.FileSystem.ReadAllText(Path.Combine(filePath, "word\document.xml")))

            '解答STEP = {0}
            Dim flg As Boolean = False
            Dim cnt As Integer = 0
            Dim xNodeList As XmlNodeList = xdoc.SelectNodes("//w:p", nsmgr)
            ' cnt is set once a child of any paragraph holds the AUTHOR field instruction and is
            ' never reset, so the text may appear in that paragraph or any later one; for example,
            ' the field in paragraph 3 and the text in paragraph 5 still passes.
            For Each Row As XmlNode In xNodeList
                For Each colum As XmlNode In Row
                    If colum("w:instrText") IsNot Nothing AndAlso CompStr(colum("w:instrText").InnerText.Trim, " AUTHOR  \* Upper  \* MERGEFORMAT ") Then
                        cnt = 1
                    End If
                    ' The text is searched in the whole paragraph's InnerText, not in the current
                    ' child, and the first hit ends both loops.
                    If colum.InnerText IsNot Nothing AndAlso (Row.InnerText.IndexOf("KANTO UNION") > -1 And cnt = 1) Then
                        flg = True
                        Exit For
                    End If
                Next
                If flg = True Then
                    Exit For
                End If
            Next
            ' No result is added when nothing matches; only a caught error adds an explicit false.
            If flg = True Then
                ret.AddResult(True)
            End If

        Catch ex As Exception
            logger.Warn("QE03")
            ret.AddResult(False)
        End Try

        'QE02 = {0}
        logger.Info("QE02")
        Return ret.IsRight
    End Function
End Class
