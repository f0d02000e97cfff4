' Grades two Word questions from the same project. Q3_21 moves a custom theme file between
' Office's document themes folder and the history backup folder through its lifecycle hooks, then
' grades recorded macros: first the extracted vbaData.xml part, then the VBA source lines. Q3_22
' checks that two schedule lines keep their text directly after their labels.
Imports Microsoft.Office.Interop.Word

Public Class Q3_21
   Inherits Q3_Pj7Base
   Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ321")
   ''' <summary>
   ''' These folder paths are computed once, when the instance is created.
   ''' </summary>
   Dim strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup") 'tmp格納先
   Dim resultFolderPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
   ''' <summary>
   ''' The theme folder depends on whether Office is a store installation.
   ''' </summary>
   Dim docThemePath As String = clsMos.GetDocumentThemesPath(clsCommon.IsStoreOffice())

   Public Overrides Sub AfterProject(isTask As Boolean)
      ' The base cleanup runs before the theme file is handled.
      MyBase.AfterProject(isTask)
      ' 問題毎に固有のデータをコピー戻し
      If Not isTask Then
         Try
            Dim exam As MOS365.fomExam = fomExam
            ' テーマ（WordTheme)
            Dim strFileName = "参加者募集.thmx"
            ' まずはWordを閉じて
            Dim strSrcThmFilePath = System.IO.Path.Combine(docThemePath, strFileName)
            Dim strOrgThmFilePath = System.IO.Path.Combine(strHistoryFolderPath, strFileName)
            Dim strResultThmFilePath = System.IO.Path.Combine(resultFolderPath, strFileName)
            ' Office is closed before the theme file is copied or deleted, so the file is no
            ' longer open.
            _App.CloseOffice(False)
            ' While the exam continues, the theme is moved to the backup folder. At exam end the
            ' theme and its Result copy are deleted.
            If Not exam.ExamEnd Then
               If System.IO.File.Exists(strSrcThmFilePath) Then
                  ' もとにコピーしてから消去
                  clsCommon.CopyFile(strSrcThmFilePath, strOrgThmFilePath)
                  clsCommon.DeleteFile(strSrcThmFilePath, 0)
               End If
            Else
               If System.IO.File.Exists(strSrcThmFilePath) Then
                  clsCommon.DeleteFile(strSrcThmFilePath, 0)
               End If
               If System.IO.File.Exists(strResultThmFilePath) Then
                  clsCommon.DeleteFile(strResultThmFilePath, 0)
               End If
            End If
         Catch ex As Exception

         End Try
      End If
   End Sub

   ''' <summary>
   ''' While the exam continues, both the installed theme and its backup copy are deleted; at exam
   ''' end only the installed theme is deleted. Any exception skips the remaining steps silently.
   ''' </summary>
   Public Overrides Sub AfterClose()
      Try
         MyBase.AfterClose()
         Dim exam As MOS365.fomExam = fomExam

         ' テーマ（WordTheme)
         Dim strFileName = "参加者募集.thmx"
         ' まずはWordを閉じて
         Dim strSrcThmFilePath = System.IO.Path.Combine(docThemePath, strFileName)
         Dim strOrgThmFilePath = System.IO.Path.Combine(strHistoryFolderPath, strFileName)
         Dim strResultThmFilePath = System.IO.Path.Combine(resultFolderPath, strFileName)
         _App.CloseOffice(False)
         If Not exam.ExamEnd Then
            If System.IO.File.Exists(strSrcThmFilePath) Then
               clsCommon.DeleteFile(strSrcThmFilePath, 0)
            End If
            If System.IO.File.Exists(strOrgThmFilePath) Then
               clsCommon.DeleteFile(strOrgThmFilePath, 0)
            End If
         Else
            If System.IO.File.Exists(strSrcThmFilePath) Then
               clsCommon.DeleteFile(strSrcThmFilePath, 0)
            End If
         End If
      Catch ex As Exception

      End Try
   End Sub

   Protected Overrides Function Mark() As Boolean
      '採点処理
      Dim ret As New clsResult()
      Dim codeLines As List(Of String)
      logger.Info("QE01")
      Dim xmlFilesFolderPath As String = ""
      logger.Info("QE01")
      Try
         'オブジェクトの取得
         Dim Doc As Document = _Word.App.ActiveDocument
         Dim paraMaxCnt As Integer = Doc.Paragraphs.Count
         Dim xmlDoc As New Xml.XmlDocument
         Dim nt As Xml.XmlNameTable = xmlDoc.NameTable
         Dim nsmgr As New Xml.XmlNamespaceManager(nt)
         clsXml.AddNamespace(nsmgr)

         xmlFilesFolderPath = System.IO.Path.Combine(StudyCurrentFolderPath, "__" & Doc.Name)
         If xmlFilesFolderPath.Length <= 0 Then
            Return False
         End If

         nsmgr.AddNamespace("wne", "http://schemas.microsoft.com/office/word/2006/wordml")
         ' A missing vbaData.xml throws and is graded False.
         xmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(System.IO.Path.Combine(xmlFilesFolderPath, "word\vbaData.xml")))
         ' With an XML declaration present, child 0 is the declaration and child 1 is the root
         ' element.
         If xmlDoc.ChildNodes(1).InnerXml.Contains("タイトル") Then
            ret.AddResult(True)
         Else
            ret.AddResult(False)
         End If

         ' With no VBA components, no macro result is added and the grade rests on the vbaData
         ' check alone.
         If Doc.VBProject.VBComponents.Count > 0 Then
            codeLines = Me.GetMacroCodeList(Doc.VBProject.VBComponents)
            Dim rightModul As New List(Of String)
            rightModul.Add("Sub タイトル()")
            rightModul.Add("    Selection.Style = ActiveDocument.Styles(""表題"")")
            rightModul.Add("End Sub")
            rightModul.Add("Sub リード文インデント()")
            rightModul.Add("    With Selection.ParagraphFormat")
            rightModul.Add("        .CharacterUnitLeftIndent = 3")
            rightModul.Add("    End With")
            rightModul.Add("End Sub")
            ret.AddResult(_IsRightWith(codeLines, rightModul))
         End If
      Catch ex As Exception
         'ファイルが開けなかった
         logger.Warn("QE03")
         ret.AddResult(False)
      End Try
      logger.Info("QE02")
      Return ret.IsRight
   End Function

   ''' <summary>
   ''' Matches expected lines in order, allowing extra code lines between them. For example,
   ''' expected A, B against code x, A, y, B: A is found at 1, the search resumes at 2, and B is
   ''' found at 3, giving two hits. Each line comparison is made by clsOfficeQuest.CompCode.
   ''' </summary>
   Private Function _IsRightWith(ByVal codeLines As List(Of String), ByVal rightLines As List(Of String)) As Boolean
      Try
         If codeLines.Count < rightLines.Count Then Return False

         Dim lineCount As Integer
         Dim hitCount As Integer = 0

         'VBA コード内容
         Dim ix As Integer
         lineCount = -1
         For rx As Integer = 0 To rightLines.Count - 1
            lineCount += 1
            For ix = lineCount To codeLines.Count - 1
               If clsOfficeQuest.CompCode(rightLines(rx), codeLines(ix)) Then
                  hitCount += 1
                  lineCount = ix
                  Exit For
               End If
            Next
            ' Stops once the search start has moved past the last code line.
            If lineCount >= codeLines.Count Then
               Exit For
            End If
         Next
         Return rightLines.Count = hitCount

      Catch
         Return False
      End Try
   End Function
End Class


Public Class Q3_22
   Inherits Q3_Pj7Base
   Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ322")

   Protected Overrides Function Mark() As Boolean
      '採点処理
      Dim ret As New clsResult()
      logger.Info("QE01")
      Try
         'オブジェクトの取得
         Dim Doc As Document = _Word.App.ActiveDocument

         ' 段落の取得
         Dim para As Paragraphs = Doc.Paragraphs
         Dim paraCount As Integer
         Dim wNo As Integer
         Dim strTxt As String
         Dim gatherCnt As Integer = 0
         Dim breakupCnt As Integer = 0
         paraCount = para.Count
         For wNo = 1 To paraCount
            strTxt = para.Item(wNo).Range.Text
            ' Matching is done by clsOfficeQuest.CompStr; the exact check on the time text follows
            ' on the next line.
            If clsOfficeQuest.CompStr(strTxt, "集　合：9：00楓市こどもセンター前集合") Then
               ' The label is four characters long, so if it starts at index 0 the time must start
               ' at index 4, with nothing in between.
               ret.AddResult(strTxt.IndexOf("集　合：") + 4 = strTxt.IndexOf("9：00楓市こどもセンター前集合"))
               gatherCnt += 1
            ElseIf clsOfficeQuest.CompStr(strTxt, "解　散：19：00楓市こどもセンター前解散") Then
               ret.AddResult(strTxt.IndexOf("解　散：") + 4 = strTxt.IndexOf("19：00楓市こどもセンター前解散"))
               breakupCnt += 1
            End If
         Next wNo
         ' Exactly one line of each kind is required; a missing or duplicated line fails.
         If Not (gatherCnt = 1 And breakupCnt = 1) Then
            ret.AddResult(False)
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
