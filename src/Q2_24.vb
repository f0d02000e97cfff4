' Grades a Word task with three checks. The first is that a style named "index heading" with a
' particular single paragraph border is applied to some paragraph. The second is that an index
' starts after the second occurrence of 索引, and the third is that the index has one column.
' BeforeProject sets the active document's bibliography style before the task. Mark asks
' GetStyleID for the qualifying style's id from the unpacked styles.xml, then asks ChkStyle
' whether any paragraph of the live document uses that id. AfterClose empties the study folder and
' removes this task's saved history entries.
Imports WD = Microsoft.Office.Interop.Word
Public Class Q2_24
    Inherits Q2_Pj8Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ224")
    ''' <summary>
    ''' Study folder under the desktop documents folder; AfterClose deletes everything inside it.
    ''' </summary>
    Private path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    ''' <summary>
    ''' Backup area under the history folder; AfterClose removes this task's saved text file and
    ''' answer folder from here.
    ''' </summary>
    Private strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
    Private resultFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

    Public Sub New()
        MyBase.New()
    End Sub

    'タスク開始前に実行する関数
    Public Overrides Sub BeforeProject(isTask As Boolean)
        ' Base setup runs first, and the style is only set when isTask is True, so calls with
        ' isTask False leave the document untouched.
        MyBase.BeforeProject(isTask)
        If isTask = True Then
            _Word.App.ActiveDocument.Bibliography.BibliographyStyle = "APA"
        End If

    End Sub

    '終了後実行
    Public Overrides Sub AfterClose()
        Dim frmExam As fomExam = fomExam
        Dim strXmlFilePath = IO.Path.Combine(strHistoryFolderPath, "2-21", "regiq2-8-1.txt")
        Dim strDestAnswerFolderPath = IO.Path.Combine(strHistoryFolderPath, "2-21_files")
        If Me._IsReview Then
            Dim currentMode = fomExam.ReviewMode
        End If

        ' Top-level files are deleted outside any Try, so a locked file throws out of AfterClose
        ' before the subfolders and history entries below are removed.
        For Each p In IO.Directory.GetFiles(path)
            System.IO.File.Delete(p)

        Next
        ' A subfolder that cannot be deleted is skipped silently and the loop carries on with the
        ' next one.
        For Each p In IO.Directory.GetDirectories(path)
            Try
                IO.Directory.Delete(p, True)
            Catch ex As Exception

            End Try

        Next
        ' The history text file and answer folder are removed only when present; a failure
        ' deleting the folder is ignored.
        If IO.File.Exists(strXmlFilePath) Then
            System.IO.File.Delete(strXmlFilePath)

        End If

        If IO.Directory.Exists(strDestAnswerFolderPath) Then
            Try
                IO.Directory.Delete(strDestAnswerFolderPath, True)
            Catch ex As Exception

            End Try

        End If
    End Sub

    '採点処理（本体）　ture=>正解　false=>不正解
    Protected Overrides Function Mark() As Boolean

        '返却用結果クラス
        Dim clsRst As New clsResult

        logger.Info("QE01")

        Dim destPath As String = ""
        'WordXMLを展開
        Try
            Dim doc As WD.Document = _Word.App.ActiveDocument
            Dim xmlDoc As New Xml.XmlDocument
            Dim nt As Xml.XmlNameTable = xmlDoc.NameTable
            Dim nsmgr As New Xml.XmlNamespaceManager(nt)
            clsXml.AddNamespace(nsmgr)
            ' Folder named after the document with a "__" prefix under the current study folder;
            ' GetStyleID reads word\styles.xml from inside it.
            destPath = IO.Path.Combine(Me.StudyCurrentFolderPath, "__" & doc.Name)

            If destPath.Length > 0 Then
                'スタイルIDを求める
                Dim strstyleId As String = ""
                strstyleId = GetStyleID(destPath)
                ' Without a qualifying style the remaining checks are skipped and this single
                ' False result decides the mark.
                If strstyleId = "" Then
                    clsRst.AddResult(False)
                    Return clsRst.IsRight
                End If
                'スタイル設定がされているか
                If ChkStyle(doc, strstyleId) Then
                    clsRst.AddResult(True)
                Else
                    clsRst.AddResult(False)
                End If
                '索引が挿入されているか
                Dim r As WD.Range = doc.Content
                ' Repeating Find on the same Range moves r from the first occurrence of 索引 to the
                ' next one, so the position check compares the index start with the end of the
                ' second match.
                With r.Find
                    .Execute("索引")
                End With
                With r.Find
                    .Execute("索引")
                End With
                '位置は正しいか
                clsRst.AddResult(doc.Indexes(1).Range.Start > r.End)
                '段は1段か
                clsRst.AddResult(doc.Indexes(1).NumberOfColumns = 1)
                ' Reached only when every check above ran without throwing.
                doc.UndoClear()

            End If

        Catch ex As Exception
            ' Any exception records one False result instead of failing the caller, for example a
            ' missing styles.xml, an absent XML attribute, or Indexes(1) on a document with no
            ' index.
            logger.Warn("QE03")
            clsRst.AddResult(False)
        End Try

        logger.Info("QE02")
        Return clsRst.IsRight
    End Function
    ''' <summary>
    ''' Returns the styleId of the first "index heading" style that has a border side drawn single,
    ''' w:sz 12 (eighths of a point, so 1.5 pt), space 0 and colour auto, or an empty string when no
    ''' style matches.
    ''' </summary>
    Private Function GetStyleID(ByRef strXmlPath As String) As String
        Dim xmlDocSt As New Xml.XmlDocument
        Dim nt As Xml.XmlNameTable = xmlDocSt.NameTable
        Dim nsmgr As New Xml.XmlNamespaceManager(nt)
        clsXml.AddNamespace(nsmgr)

        xmlDocSt.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(strXmlPath, "word\styles.xml")))
        Dim xnlst As Xml.XmlNodeList = xmlDocSt.SelectNodes("//w:styles/w:style", nsmgr)
        Dim sstyleId As String = ""
        For Each xn As Xml.XmlNode In xnlst
            If xn("w:pPr") IsNot Nothing Then
                If xn("w:pPr")("w:pBdr") IsNot Nothing Then
                    ' Any border side can satisfy the test, because the child element's name is
                    ' never checked.
                    For Each ipr As Xml.XmlNode In xn("w:pPr")("w:pBdr")
                        ' A style without w:name, or a border element lacking one of the tested
                        ' attributes, throws here and the exception surfaces in Mark.
                        If xn("w:name").Attributes("w:val").Value IsNot Nothing Then
                            If xn("w:name").Attributes("w:val").Value = "index heading" Then
                                If ipr.Attributes("w:val").Value = "single" Then
                                    If ipr.Attributes("w:sz").Value = "12" Then
                                        If ipr.Attributes("w:space").Value = "0" Then
                                            If ipr.Attributes("w:color").Value = "auto" Then
                                                sstyleId = xn.Attributes("w:styleId").Value

                                                ' Leaves only the border loop; the test after it
                                                ' stops the style loop as well.
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            If sstyleId <> "" Then Exit For
        Next
        Return sstyleId
    End Function
    ''' <summary>
    ''' True when at least one w:pPr in the document's flat Open XML has a pStyle equal to sstyleId;
    ''' a single matching paragraph anywhere is enough.
    ''' </summary>
    Private Function ChkStyle(ByRef doc As WD.Document, ByRef sstyleId As String) As Boolean
        Dim xmlDoc As New Xml.XmlDocument
        Dim nt As Xml.XmlNameTable = xmlDoc.NameTable
        Dim nsmgr As New Xml.XmlNamespaceManager(nt)
        clsXml.AddNamespace(nsmgr)
        ' WordOpenXML reflects the document as it is open in Word, whereas GetStyleID reads a copy
        ' on disk.
        xmlDoc.LoadXml(doc.WordOpenXML)
        Dim xnl As Xml.XmlNodeList = xmlDoc.SelectNodes("//w:p/w:pPr", nsmgr)
        Dim Isset As Boolean = False
        For Each xn As Xml.XmlNode In xnl
            If xn("w:pStyle") IsNot Nothing Then
                If xn("w:pStyle").Attributes("w:val").Value = sstyleId Then
                    Isset = True
                End If
            End If
        Next
        Return Isset

    End Function


End Class
