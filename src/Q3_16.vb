' Stages, restores and grades the practice files for a group of Word questions, one class per
' question, each overriding lifecycle hooks of its base class. BeforeProject copies the practice
' document into the study folder on the desktop. AfterProject and AfterClose close Office, put the
' registry and files back, and remove leftovers. Mark inspects either the active Word document or
' the XML parts extracted from it, and adds each check to a clsResult whose IsRight value becomes
' the grade. Q3_16 saves and resets the Office VBAWarnings registry value through text files under
' the history backup folder. Q3_17 carries the edited document between runs by keeping a copy in
' that same backup folder.
Imports System.Text
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Win32
Imports System.Xml

Public Class Q3_16
   Inherits Q3_Pj6Base
   Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ316")

   ''' <summary>
   ''' Runs only outside task mode: the document comes from resources folder 3 and overwrites
   ''' whatever copy is already in the study folder.
   ''' </summary>
   Public Overrides Sub BeforeProject(isTask As Boolean)
      If isTask = False Then
         Dim strDstFolder As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

         ''  Resourcesフォルダーパスを取得
         Dim strResourcesFolderPath As String = clsMosBase.GetResourcesFolderPath(3)

         Dim strDstFile As String = System.IO.Path.Combine(strDstFolder, "防犯インフォメーション.docx")
         clsCommon.CopyFile(System.IO.Path.Combine(strResourcesFolderPath, "防犯インフォメーション.docx"), strDstFile)
      End If
   End Sub

   Public Overrides Sub AfterProject(isTask As Boolean)
      ' Wordファイルを閉じる
      Dim strStudyFolderPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
      ' Q3_17 stores its document copy in this same backup folder and deletes the whole folder at
      ' exam end, which also removes the 3-16 subfolder used here.
      Dim strHistoryBackupPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

      'レジストリTMP資料の格納フォルダを作成
      Dim exam As MOS365.fomExam = fomExam
      ' The backup folder is only created while the exam is still running, so nothing is recreated
      ' after the final end.
      If Not System.IO.Directory.Exists(strHistoryBackupPath) Then
         If exam.ExamEnd = False Then System.IO.Directory.CreateDirectory(strHistoryBackupPath)
      End If

      ' Office is closed before the registry value is changed and before the study document is
      ' deleted at the end of this method, so Word no longer has the file open.
      _App.CloseOffice(False)

      ' The user_ file is only read by this method and the other file is only written by it;
      ' AfterClose deletes the written one.
      Dim strRegFile As String = "user_regiq3-6-1.txt"
      Dim strTmpRegFile As String = "regiq3-6-1.txt"

      Dim strHistoryQuestPath = System.IO.Path.Combine(strHistoryBackupPath, "3-16")
      Dim strExecFolderPath = System.IO.Path.Combine(strStudyFolderPath, "3-16")
      Dim strTmpFilePath As String = System.IO.Path.Combine(strHistoryQuestPath, strTmpRegFile)
      Dim strUserRegFilePath As String = System.IO.Path.Combine(strHistoryQuestPath, strRegFile)

      ''  Wordの設問番号のResultフォルダーパスを取得
      Dim strResultQuestPath As String = System.IO.Path.Combine(System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result"), "3-16")

      'レジストリ設定保持
      Dim orgValue As Object = clsCommon.GetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings")

      ' There are three outcomes. NoScoringEnd and ExamEnd both restore the value stored in the
      ' user_ file. The remaining case backs up the current value and forces 2.
      If exam.NoScoringEnd Then
         '採点処理を行わないで終了した場合
         Dim sValue As String = ""
         If System.IO.File.Exists(strUserRegFilePath) Then
            Using sr As New IO.StreamReader(strUserRegFilePath, System.Text.Encoding.GetEncoding("shift_jis"))
               sValue = sr.ReadToEnd()
               sr.Close()
            End Using
         End If
         ' When the file is missing or empty, sValue stays empty and the key is set to 2. When the
         ' file holds text such as "4", that string is passed through as the DWord value.
         If String.IsNullOrEmpty(sValue) Then
            clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", 2, RegistryValueKind.DWord)
         Else
            clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", sValue, RegistryValueKind.DWord)
         End If
      Else
         If exam.ExamEnd = False Then '通常終了でない場合
            If System.IO.Directory.Exists(strHistoryQuestPath) = False Then
               System.IO.Directory.CreateDirectory(strHistoryQuestPath)
            End If

            'レジストリの環境をバックアップ
            If Not IsNothing(orgValue) Then
               ' The False argument overwrites any earlier backup. CLng requires a numeric
               ' registry value, otherwise the exception ends the method.
               Using sw As New IO.StreamWriter(strTmpFilePath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                  sw.Write(CLng(orgValue))
                  sw.Close()
               End Using
            End If

            ' Forced to 2 whether or not a backup was written; a missing registry value skips only
            ' the backup.
            clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", 2, RegistryValueKind.DWord)
         Else
            Dim sValue As String = ""
            If System.IO.File.Exists(strUserRegFilePath) Then
               Using sr As New IO.StreamReader(strUserRegFilePath, System.Text.Encoding.GetEncoding("shift_jis"))
                  sValue = sr.ReadToEnd()
                  sr.Close()
               End Using
            End If
            If String.IsNullOrEmpty(sValue) Then
               clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", 2, RegistryValueKind.DWord)
            Else
               clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", sValue, RegistryValueKind.DWord)
            End If

         End If
      End If
      ' The per-question Result folder is removed recursively, only at exam end and only after the
      ' registry value has been restored.
      If exam.ExamEnd Then
         'EndExam時にファイルの削除を行う
         If System.IO.Directory.Exists(strResultQuestPath) Then
            System.IO.Directory.Delete(strResultQuestPath, True)
         End If
      End If

      '収録ファイル（studyWordフォルダーコピー分を削除)
      If isTask = False Then
         ' Removes the copy that BeforeProject staged outside task mode.
         System.IO.File.Delete(System.IO.Path.Combine(strStudyFolderPath, "防犯インフォメーション.docx"))
      End If
   End Sub

   ''' <summary>
   ''' Deletes the backup text file and sets VBAWarnings to 2, whatever value the backup held.
   ''' </summary>
   Public Overrides Sub AfterClose()
      Dim strStudyFolderPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
      Dim strHistoryBackupPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

      Dim strTmpRegFile As String = "regiq3-6-1.txt"

      Dim strTmpFilePath As String = System.IO.Path.Combine(System.IO.Path.Combine(strHistoryBackupPath, "3-16"), strTmpRegFile)
      If System.IO.File.Exists(strTmpFilePath) Then
         System.IO.File.Delete(strTmpFilePath)
      End If

      'Wordも閉じたタイミングでレジストリを元に戻す
      clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", 2, RegistryValueKind.DWord)

   End Sub

   ''' <summary>
   ''' The check passes only when VBAWarnings reads as 4. reg.Equals(4) compares the boxed value
   ''' with Integer 4, so a stored DWord of 4 matches. A missing value adds False, and any other
   ''' value adds no result at this step.
   ''' </summary>
   Protected Overrides Function Mark() As Boolean
      '採点処理
      Dim ret As New clsResult()
      logger.Info("QE01")

      Try
         'オブジェクトの取得
         Dim doc As Document = _Word.App.ActiveDocument

         Dim reg As Object = clsCommon.GetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings")
         If IsNothing(reg) Then
            ret.AddResult(False)
         ElseIf reg.Equals(4) Then
            ret.AddResult(True)
         End If
         ' Clears Word's undo stack after grading.
         doc.UndoClear()

      Catch ex As Exception
         'ファイルが開けなかった
         logger.Warn("QE03")
         ret.AddResult(False)
      End Try
      logger.Info("QE02")
      Return ret.IsRight()
   End Function
End Class


Public Class Q3_17
   Inherits Q3_Pj6Base
   Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ317")

   ''' <summary>
   ''' Task mode only. The backup copy saved by AfterProject is preferred, so edits from the
   ''' previous run carry over. The resource original is used only when no backup copy exists.
   ''' </summary>
   Public Overrides Sub BeforeProject(isTask As Boolean)
      If isTask Then
         Dim strDstFolder As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

         ''  Resourcesフォルダーパスを取得
         Dim strResourcesFolderPath As String = clsMosBase.GetResourcesFolderPath(3)
         Dim strHistoryBackupPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

         Dim strDstFile As String = System.IO.Path.Combine(strDstFolder, "防犯インフォメーション.docx")
         Dim strOrgFile As String = System.IO.Path.Combine(strResourcesFolderPath, "防犯インフォメーション.docx")
         Dim strHistoryBackupFile As String = System.IO.Path.Combine(strHistoryBackupPath, "防犯インフォメーション.docx")
         If Not System.IO.File.Exists(strHistoryBackupFile) Then
            clsCommon.CopyFile(strOrgFile, strDstFile)
         Else
            clsCommon.CopyFile(strHistoryBackupFile, strDstFile)
         End If
      End If
   End Sub

   ''' <summary>
   ''' The edited study file is copied into the backup folder before it is deleted; reversing the
   ''' two steps would lose the edits. At exam end the whole backup folder is removed.
   ''' </summary>
   Public Overrides Sub AfterProject(isTask As Boolean)
      If isTask Then
         Dim strStudyFolderPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
         Dim strHistoryBackupPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

         Dim strStudyFile As String = System.IO.Path.Combine(strStudyFolderPath, "防犯インフォメーション.docx")
         Dim strHistoryBackupFile As String = System.IO.Path.Combine(strHistoryBackupPath, "防犯インフォメーション.docx")

         Dim exam As MOS365.fomExam = fomExam
         clsCommon.CopyFile(strStudyFile, strHistoryBackupFile)

         System.IO.File.Delete(strStudyFile)

         '最後の処理が終了したらbackupを消す
         If exam.ExamEnd Then
            If System.IO.Directory.Exists(strHistoryBackupPath) Then
               System.IO.Directory.Delete(strHistoryBackupPath, True)
            End If
         End If

      End If

   End Sub

   ''' <summary>
   ''' Replaces the study file with a fresh resource original, in any mode.
   ''' </summary>
   Public Overrides Sub AfterClose()
      Dim strStudyFolderPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
      Dim strResourcesFolderPath As String = clsMosBase.GetResourcesFolderPath(3)

      Dim strStudyFile As String = System.IO.Path.Combine(strStudyFolderPath, "防犯インフォメーション.docx")

      System.IO.File.Delete(strStudyFile)

      Dim strDstFile As String = System.IO.Path.Combine(strStudyFolderPath, "防犯インフォメーション.docx")
      clsCommon.CopyFile(System.IO.Path.Combine(strResourcesFolderPath, "防犯インフォメーション.docx"), strDstFile)

   End Sub

   ''' <summary>
   ''' Checks the heading 1 colour in two places: styles.xml in the "__" plus document name folder,
   ''' and styles.xml produced from the saved file by clsWordQuest.WriteWordXML. Each matching style
   ''' adds three results: colour 0C3512, theme accent3 and shade 80.
   ''' </summary>
   Protected Overrides Function Mark() As Boolean
      '採点処理
      Dim ret As New clsResult()

      Dim xmlFilesFolderPath As String = ""
      Dim strXmlFile As String = ""

      Dim strStudyFolderPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
      Dim strFileName As String = System.IO.Path.Combine(strStudyFolderPath, "防犯インフォメーション.docx")

      Dim strWordXmlFolder As String = ""

      logger.Info("QE01")
      Try
         Dim xmlDoc As New XmlDocument
         Dim nt As XmlNameTable = xmlDoc.NameTable
         Dim nsmgr As New XmlNamespaceManager(nt)
         clsXml.AddNamespace(nsmgr)

         'オブジェクトの取得
         Dim doc As Document = _Word.App.ActiveDocument

         xmlFilesFolderPath = System.IO.Path.Combine(strStudyFolderPath, "__" & doc.Name)
         ' When that folder is missing, xmlDoc stays empty, so the second loop finds no styles and
         ' only this False counts from that source.
         If System.IO.Directory.Exists(xmlFilesFolderPath) = True Then
            xmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(System.IO.Path.Combine(xmlFilesFolderPath, "word\styles.xml")))
         Else
            ret.AddResult(False)
         End If

         Dim xDocNew As New XmlDocument
         Dim ntNew As XmlNameTable = xmlDoc.NameTable
         Dim nsmgrNew As New XmlNamespaceManager(ntNew)
         ' The second source is built from the file on disk rather than from the live Word
         ' document.
         strWordXmlFolder = clsWordQuest.WriteWordXML(strFileName)
         xDocNew.LoadXml(My.Computer.FileSystem.ReadAllText(System.IO.Path.Combine(strWordXmlFolder, "word\styles.xml")))

         ' nsmgr is reused for xDocNew; its "w" prefix must have been registered by
         ' clsXml.AddNamespace, or the query throws.
         Dim xNodeList2 As XmlNodeList = xDocNew.SelectNodes("//w:styles/w:style", nsmgr)
         Dim xNode2 As Xml.XmlNode
         For Each xNode2 In xNodeList2
            ' A style without w:name, or a heading 1 whose w:rPr lacks w:color or one of the three
            ' attributes, throws NullReferenceException, and the catch records False.
            If xNode2.Item("w:name").Attributes("w:val").Value = "heading 1" AndAlso Not IsNothing(xNode2.Item("w:rPr")) Then
               ret.AddResult(xNode2.Item("w:rPr").Item("w:color").Attributes.GetNamedItem("w:val").Value = "0C3512")
               ret.AddResult(xNode2.Item("w:rPr").Item("w:color").Attributes.GetNamedItem("w:themeColor").Value = "accent3")
               ret.AddResult(xNode2.Item("w:rPr").Item("w:color").Attributes.GetNamedItem("w:themeShade").Value = "80")
            End If
         Next

         Dim xNodeList As XmlNodeList = xmlDoc.SelectNodes("//w:styles/w:style", nsmgr)
         Dim xNode As Xml.XmlNode
         For Each xNode In xNodeList
            If xNode.Item("w:name").Attributes("w:val").Value = "heading 1" AndAlso Not IsNothing(xNode.Item("w:rPr")) Then
               ret.AddResult(xNode.Item("w:rPr").Item("w:color").Attributes.GetNamedItem("w:val").Value = "0C3512")
               ret.AddResult(xNode.Item("w:rPr").Item("w:color").Attributes.GetNamedItem("w:themeColor").Value = "accent3")
               ret.AddResult(xNode.Item("w:rPr").Item("w:color").Attributes.GetNamedItem("w:themeShade").Value = "80")
            End If
         Next

         doc.UndoClear()

      Catch ex As Exception
         'ファイルが開けなかった
         logger.Warn("QE03")
         ret.AddResult(False)
      Finally
         ' Runs even after a failure, so the folder written by WriteWordXML is always cleaned up.
         ' If WriteWordXML itself threw, the folder string still holds its initial value.
         clsWordQuest.DeleteWordXML(strWordXmlFolder, strXmlFile)
      End Try
      logger.Info("QE02")
      Return ret.IsRight
   End Function
End Class


Public Class Q3_18
   Inherits Q3_Pj6Base
   Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ318")

   ''' <summary>
   ''' Passes when the body-level section properties set line numbering to restart at each new
   ''' section.
   ''' </summary>
   Protected Overrides Function Mark() As Boolean
      '採点処理
      Dim ret As New clsResult()
      Dim xmlFilesFolderPath As String = ""

      logger.Info("QE01")
      Try
         Dim xmlDoc As New XmlDocument
         Dim nt As XmlNameTable = xmlDoc.NameTable
         Dim nsmgr As New XmlNamespaceManager(nt)
         clsXml.AddNamespace(nsmgr)

         'オブジェクトの取得
         Dim doc As Document = _Word.App.ActiveDocument
         Dim exam As MOS365.fomExam = fomExam

         Dim strStudyFolderPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
         xmlFilesFolderPath = System.IO.Path.Combine(strStudyFolderPath, "__" & doc.Name)
         ' This styles.xml load is immediately replaced by document.xml below, so it only matters
         ' for adding False when the folder is missing.
         If System.IO.Directory.Exists(xmlFilesFolderPath) = True Then
            xmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(System.IO.Path.Combine(xmlFilesFolderPath, "word\styles.xml")))
         Else
            ret.AddResult(False)
         End If

         ' When the extraction folder is missing, this read throws and the catch adds False, so a
         ' missing folder always fails.
         xmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(System.IO.Path.Combine(xmlFilesFolderPath, "word\document.xml")))
         Dim xNodeListPPr As XmlNodeList = xmlDoc.SelectNodes("//w:document/w:body/w:p/w:pPr/w:sectPr", nsmgr)
         ' Only w:sectPr directly under w:body is evaluated in the loop; section breaks stored
         ' inside paragraph properties are not checked.
         Dim xNodeListSectPr As XmlNodeList = xmlDoc.SelectNodes("//w:document/w:body/w:sectPr", nsmgr)
         Dim xNodeSectPr As Xml.XmlNode
         For Each xNodeSectPr In xNodeListSectPr
            ' A sectPr without lnNumType or without a restart attribute adds no result rather than
            ' False.
            If Not IsNothing(xNodeSectPr.Item("w:lnNumType")) AndAlso Not IsNothing(xNodeSectPr.Item("w:lnNumType").Attributes("w:restart")) _
               AndAlso xNodeSectPr.Item("w:lnNumType").Attributes("w:restart").Value = "newSection" Then
               ret.AddResult(True)
            End If
         Next

         doc.UndoClear()

      Catch ex As Exception
         'ファイルが開けなかった
         logger.Warn("QE03")
         ret.AddResult(False)
      End Try
      logger.Info("QE02")
      Return ret.IsRight
   End Function
End Class


Public Class Q3_19
   Inherits Q3_Pj6Base
   Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ319")

   Protected Overrides Function Mark() As Boolean
      '採点処理
      Dim ret As New clsResult()
      logger.Info("QE01")
      Try
         'オブジェクトの取得
         Dim Doc As Document = _Word.App.ActiveDocument
         Dim hyouText As String = ""

         ' Without any inline shape the check fails without reading the XML.
         If Doc.InlineShapes.Count = 0 Then
            ret.AddResult(False)
         Else
            Dim xmlDoc As New Xml.XmlDocument
            Dim nt As XmlNameTable = xmlDoc.NameTable
            Dim nsmgr As New XmlNamespaceManager(nt)
            clsXml.AddNamespace(nsmgr)

            xmlDoc.LoadXml(Doc.WordOpenXML)
            Dim nodes As XmlNodeList = xmlDoc.SelectNodes("//w:t", nsmgr)
            Dim node As Xml.XmlNode
            For Each node In nodes
               ' The run text is converted to full-width and then upper case before comparing, so
               ' half-width variants of the title still match.
               If StrConv(StrConv(node.InnerText, VbStrConv.Wide), VbStrConv.Uppercase) = "説明会日程" Then
                  ' w:t sits in w:r, which sits in the paragraph. The paragraph's InnerText also
                  ' includes field instruction text, so a caption reads as the label, the SEQ
                  ' field code, the number 2 and then the title. The two accepted forms differ
                  ' only by a space before the title.
                  hyouText = node.ParentNode.ParentNode.InnerText
                  ret.AddResult(hyouText = "表  SEQ 表 \* ARABIC 2説明会日程" _
                                       OrElse hyouText = "表  SEQ 表 \* ARABIC 2 説明会日程")
                  ' Expects the caption's next sibling to be the table. The checks take the
                  ' sibling's third child node, then that node's second child and the child after
                  ' it. Any missing node throws and is graded False.
                  ret.AddResult(node.ParentNode.ParentNode.NextSibling.ChildNodes(2).ChildNodes(1).InnerText = "日時")
                  ret.AddResult(node.ParentNode.ParentNode.NextSibling.ChildNodes(2).ChildNodes(1).NextSibling.InnerText = "会場")
               End If
            Next
         End If
         Doc.UndoClear()
      Catch ex As Exception
         'ファイルが開けなかった
         logger.Warn("QE03")
         ret.AddResult(False)
      End Try
      logger.Info("QE02")
      Return ret.IsRight()
   End Function
End Class


Public Class Q3_20
   Inherits Q3_Pj6Base
   Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ320")

   Protected Overrides Function Mark() As Boolean
      '採点処理
      Dim ret As New clsResult()
      logger.Info("QE01")
      Try
         'オブジェクトの取得
         Dim doc As Document = _Word.App.ActiveDocument
         Dim count_sources As Integer
         Dim src As Source

         ' Any count other than one returns False at once, which also skips the closing QE02 log
         ' line.
         count_sources = doc.Bibliography.Sources.Count
         If count_sources <> 1 Then
            Return False
         End If

         src = doc.Bibliography.Sources.Item(1)
         ' 参考文献の種類・年・月・日・文書の作成者・自治体名
         ret.AddResult(src.Field("SourceType") = "Interview")
         ret.AddResult(src.field("Year") = "2024")
         ret.AddResult(src.Field("Month") = "5")
         ret.AddResult(src.Field("Day") = "20")

         ' The path selects the last name of the first interviewee, and the next check the last
         ' name of the first interviewer.
         ret.AddResult(src.field("Author//b:Interviewee//b:NameList//b:Person//b:Last") = _
                       "わかば警察署長")
         ret.AddResult(src.field("Author//b:Interviewer//b:NameList//b:Person//b:Last") = _
                       "危機管理課長")


         ' 段落の取得
         Dim para As Paragraphs = doc.Paragraphs
         Dim paraCount As Integer = para.Count
         Dim wNo As Integer = 0
         Dim strTxt As String
         For wNo = 1 To paraCount
            strTxt = para.Item(wNo).Range.Text
            ' The check runs once, at the third paragraph from the end. For example, with 12
            ' paragraphs it runs at 10: the heading must start paragraph 9 or 5, and the entry
            ' must start paragraph 10 or 8. IndexOf equal to 0 means the text starts with that
            ' string. With fewer than 8 paragraphs a fallback index can fall below 1, and the
            ' resulting error is graded False.
            If wNo = paraCount - 2 Then
               ' 1 参考文献
               ' 2 最後1 文献
               ' 3 改ページ
               ' 4 最後
               ret.AddResult(para.Item(wNo - 1).Range.Text.IndexOf("文献目録") = 0 _
                             OrElse para.Item(wNo - 5).Range.Text.IndexOf("文献目録") = 0)
               ' Accepts several bibliography styles: a bare name, a numbered entry, a bracketed
               ' type prefix, or a name-with-role line two paragraphs earlier.
               ret.AddResult(para.Item(wNo).Range.Text.IndexOf("わかば警察署長") = 0 _
                              OrElse para.Item(wNo).Range.Text.IndexOf("1. わかば警察署長") = 0 _
                              OrElse para.Item(wNo).Range.Text.IndexOf("[インタビュー] / インタビュー対象者 わかば警察署長") = 0 _
                              OrElse para.Item(wNo - 2).Range.Text.IndexOf("わかば警察署長, Interviewee") = 0)

            End If
         Next wNo
      Catch ex As Exception
         'ファイルが開けなかった
         logger.Warn("QE03")
         ret.AddResult(False)
      End Try
      logger.Info("QE02")
      Return ret.IsRight()
   End Function
End Class
