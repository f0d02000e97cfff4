' Grades a document-protection exercise from two sources: live properties of the active Word
' document and the settings.xml part of an unpacked copy of the package in the study folder. Each
' check adds one item to a clsResult. Any exception, including a missing folder or part, adds a
' failing item, and IsRight is returned.
Imports log4net
Imports System.IO
Imports System.Xml
Imports Microsoft.Office.Interop

Public Class Q4_21
    Inherits Q4_Pj7Base

    '====================================================================================================
    '　Constructor
    '====================================================================================================

    '宣言
    Dim logger As ILog = LogManager.GetLogger("LQ421")

    Public Sub New()
    End Sub

    '====================================================================================================
    '　Reference Answer Mark
    '====================================================================================================
    Protected Overrides Function Mark() As Boolean

        Dim result As New clsResult()
        Dim strPath As String = ""

        logger.Info("QE01")

        Try
            Dim wdDoc As Word.Document

            wdDoc = _Word.App.ActiveDocument
            'スタイルセパレータの表示の制限の無効化
            result.AddResult(wdDoc.EnforceStyle = False)
            '文書保護の形式が選択されて制限が解除されている
            result.AddResult(_Word.App.ActiveDocument.ProtectionType = Word.WdProtectionType.wdAllowOnlyFormFields)

            Dim xmlDoc As New XmlDocument
            Dim nt As XmlNameTable = xmlDoc.NameTable
            Dim nsm As New XmlNamespaceManager(nt)
            ' XPath queries that use the w prefix need it to resolve through nsm, which is passed
            ' to clsXml.AddNamespace before any query runs.
            clsXml.AddNamespace(nsm)

            ''文書が読み取り専用に設定されている
            strPath = System.IO.Path.Combine(StudyCurrentFolderPath, "__" & wdDoc.Name)

            If strPath.Length <= 0 Then Return False

            ' The unpacked copy is expected in a folder named "__" plus the document name. If
            ' word\settings.xml is missing there, ReadAllText throws and the catch records a
            ' failure.
            xmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(System.IO.Path.Combine(strPath, "word\settings.xml")))

            ' The protection element must exist but carry no w:hash attribute. The Attributes
            ' indexer returns Nothing when the attribute is absent. A password-hashed protection
            ' fails, and so does a package with no element at all.
            Dim xnode As XmlNode = xmlDoc.SelectSingleNode("//w:documentProtection", nsm)
            If Not IsNothing(xnode) Then
                result.AddResult(IsNothing(xnode.Attributes("w:hash")))
            Else
                result.AddResult(False)
            End If

            wdDoc.UndoClear()

        Catch ex As Exception
            logger.Warn("QE03")
            result.AddResult(False)
        End Try

        logger.Info("QE02")
        Return result.IsRight
    End Function

End Class
