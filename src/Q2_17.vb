' Scores a recorded-macro task and manages the user's Normal.dotm template around it. AfterProject
' works only for a single-task run. It closes Office, saves the current template into 2-17_Answer,
' copies a backed-up or study-folder template over it, and removes the 2-17 folders once the exam
' has ended. AfterClose discards the saved answer template and copies the backup template back.
' Mark reads macro code from the document or, when too little is found, from the Normal template.
' It checks the code lines, the wavy underline on a heading and that recording has stopped.
Imports System.IO
Public Class Q2_17
    Inherits Q2_Pj6Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ217") 'ロガー

    Public Overrides Sub AfterProject(ByVal isTask As Boolean)
        ' Q2_15.AfterProject performs these same template steps when isTask is False, so this
        ' block covers the single-task case.
        If isTask = True Then
            Dim objStudyFolderPath As String = System.IO.Path.Combine(
                    System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                    clsMos._StudyDocumentsFolderName,
                    clsMos._StudyFolderName)
            Dim objBackupFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            Dim normalFilePath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
            Dim objResultFolderPath As String = System.IO.Path.Combine(
                    System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                    clsMos._StudyDocumentsFolderName,
                    "Result")
            Dim objResult_Q217FolderPath As String = System.IO.Path.Combine(objResultFolderPath, "2-17")
            Dim objResult_Q217Answer_FolderPath As String = System.IO.Path.Combine(objResultFolderPath, "2-17_Answer")
            Dim objMain As fomExam = fomExam
            '退避フォルダーの作成
            If System.IO.Directory.Exists(objBackupFolderPath) = False Then
                ' The backup root is created only while the exam runs. After ExamEnd nothing is
                ' created, and the steps below only copy from the study folder or delete.
                If objMain.ExamEnd = True Then
                Else
                    System.IO.Directory.CreateDirectory(objBackupFolderPath)
                End If
            End If
            ' An exception here ends the remaining template steps with nothing logged.
            Try
                Dim strBackup_Q217FolderPath As String = System.IO.Path.Combine(objBackupFolderPath, "2-17")
                Dim strBackup_Q217Answer_FolderPath As String = System.IO.Path.Combine(objBackupFolderPath, "2-17_Answer")
                Dim studyNormal As String = ""
                ' Office is closed before the template file is copied or overwritten.
                _App.CloseOffice(False)
                ' The current template is saved only while the exam runs and only if it exists.
                ' File.Copy does not create folders, so 2-17_Answer must already exist.
                If objMain.ExamEnd = False AndAlso File.Exists(normalFilePath) Then
                    File.Copy(normalFilePath, Path.Combine(strBackup_Q217Answer_FolderPath, "Normal.dotm"), True)
                End If
                ' The source is the 2-17 backup while running, or the study folder's 2-17 copy
                ' after the exam. If that file is missing, the user template stays as it is.
                If objMain.ExamEnd = False Then
                    studyNormal = System.IO.Path.Combine(strBackup_Q217FolderPath, "Normal.dotm")
                Else
                    studyNormal = System.IO.Path.Combine(objStudyFolderPath, "2-17\Normal.dotm")
                End If
                If (System.IO.File.Exists(studyNormal)) Then
                    System.IO.File.Copy(studyNormal, normalFilePath, True)
                End If
                ' After the exam ends, both backup folders and both result folders for 2-17 are
                ' deleted recursively.
                If objMain.ExamEnd = True Then
                    If Directory.Exists(strBackup_Q217FolderPath) = True Then
                        Directory.Delete(strBackup_Q217FolderPath, True)
                    End If
                    If Directory.Exists(strBackup_Q217Answer_FolderPath) = True Then
                        Directory.Delete(strBackup_Q217Answer_FolderPath, True)
                    End If
                    If (Directory.Exists(objResult_Q217FolderPath)) Then
                        Directory.Delete(objResult_Q217FolderPath, True)
                    End If
                    If (Directory.Exists(objResult_Q217Answer_FolderPath)) Then
                        Directory.Delete(objResult_Q217Answer_FolderPath, True)
                    End If
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Unlike Q2_15.AfterClose, this method never deletes folders. It only discards the saved
    ''' answer template and restores the backup template through clsCommon.CopyFile, each when its
    ''' file exists.
    ''' </summary>
    Public Overrides Sub AfterClose()
        Dim objStudyFolderPath As String = System.IO.Path.Combine(
                    System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                    clsMos._StudyDocumentsFolderName,
                    clsMos._StudyFolderName)
        Dim objBackupFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim normalFilePath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        '復習モードの場合、復習対象になっていないものはバックアップから戻さない
        If (_IsReview AndAlso fomExam.ReviewMode <> fomExam.ReviewModes.Project AndAlso _ExamQuest.QuestNo <> 17) Then
        Else
            Dim strBackup_Q217FolderPath As String = System.IO.Path.Combine(objBackupFolderPath, "2-17")
            Dim strBackup_Q217Answer_FolderPath As String = System.IO.Path.Combine(objBackupFolderPath, "2-17_Answer")
            If System.IO.File.Exists(System.IO.Path.Combine(strBackup_Q217Answer_FolderPath, "Normal.dotm")) Then
                System.IO.File.Delete(System.IO.Path.Combine(strBackup_Q217Answer_FolderPath, "Normal.dotm"))
            End If
            If System.IO.File.Exists(System.IO.Path.Combine(strBackup_Q217FolderPath, "Normal.dotm")) Then
                clsCommon.CopyFile(System.IO.Path.Combine(strBackup_Q217FolderPath, "Normal.dotm"), normalFilePath)
            End If

        End If

    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim clsResult As New clsResult() ' 第1引数に判定結果を入れる　
        Dim strFolderPath As String = ""

        logger.Info("QE01") '規定のログを出力。プロジェクト名（プロジェクトID) + テスト項目（試験カテゴリ + a）

        Try
            Dim objXmlDoc As New System.Xml.XmlDocument()
            Dim objView As fomExam = fomExam
            ' The document's package is expected unpacked in a folder named __ plus the document
            ' name under StudyCurrentFolderPath. Failing to read or parse word\vbaData.xml adds
            ' one failing result, and the macro checks below run either way.
            strFolderPath = System.IO.Path.Combine(StudyCurrentFolderPath, "__" & _Word.App.ActiveDocument.Name)
            If strFolderPath.Length <= 0 Then
                Return False
            End If
            objXmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(System.IO.Path.Combine(strFolderPath, "word\vbaData.xml")))

        Catch ex As Exception
            clsResult.AddResult(False)
        End Try


        Try
            Dim objDoc As Word.Document = _Word.App.ActiveDocument
            ' When the document has no VB components, nothing inside runs and no macro results are
            ' added.
            If objDoc.VBProject.VBComponents.Count > 0 Then

                Dim objMacroCodeList As List(Of String) = GetMacroCodeList(objDoc.VBProject.VBComponents) ' マクロを配列に格納

                ' When the document yields seven or fewer code lines, the Normal template's
                ' project is read instead. The next check then requires at least eight lines.
                If objMacroCodeList.Count <= 7 Then
                    objMacroCodeList = GetMacroCodeList(_Word.App.NormalTemplate.VBProject.VBComponents)
                End If
                clsResult.AddResult(objMacroCodeList.Count > 7)

                'S01
                Dim rightCodes = {
                    "Sub 下線設定()",
                    "'",
                    "' 下線設定 Macro",
                    "'",
                    "'",
                    "    Selection.ClearFormatting",
                    "    Selection.Font.Underline = wdUnderlineWavy",
                            "End Sub"}

                ' rightCodes holds eight lines that _IsRightWith needs in that order. The
                ' line-count check below requires exactly eight, so the two checks together accept
                ' no extra lines.
                Dim chkClass As New clsResult()

                chkClass.AddResult(_IsRightWith(objMacroCodeList.ToArray, rightCodes))
                clsResult.AddResult(chkClass.IsRight)
                clsResult.AddResult(objMacroCodeList.Count = rightCodes.Length)

                Dim objParagraphs As Word.Paragraphs = objDoc.Paragraphs
                Dim intCnt As Integer = objParagraphs.Count
                Dim bRtn As Boolean = False
                Dim strParagragh As String = ""
                ' Every paragraph containing the heading is checked. intCharPos runs over the
                ' heading's 12 characters from its 0-based start, and +1 converts it to Word's
                ' 1-based index. A heading at index 0 checks Characters(1) through Characters(12).
                For i = 1 To intCnt
                    strParagragh = objParagraphs.Item(i).Range.Text
                    If strParagragh.Contains("【オータムキャンプ報告】") Then
                        Dim intW = strParagragh.IndexOf("【オータムキャンプ報告】")
                        For intCharPos = intW To strParagragh.IndexOf("【オータムキャンプ報告】") + 11
                            clsResult.AddResult(objParagraphs.Item(i).Range.Characters(intCharPos + 1).Font.Underline = Word.WdUnderline.wdUnderlineWavy)
                        Next
                        bRtn = True
                    End If
                Next
                ' This fails the task when no paragraph contained the heading.
                clsResult.AddResult(bRtn)
                ' Recording must have been stopped for the task to pass.
                clsResult.AddResult(Not _Word.IsMacroRecording())
                objDoc.UndoClear()
            End If

        Catch ex As Exception
            logger.Warn("QE03")
            clsResult.AddResult(False)
        End Try


        logger.Info("QE02")

        Return clsResult.IsRight

    End Function

    ''' <summary>
    ''' Walks the code lines once, advancing pos each time CompCode matches the current expected
    ''' line. Expected lines must therefore appear in order, while unrelated lines between them are
    ''' ignored. For example, expected {A,B} against {A,X,B} reaches pos 2 and passes, but against
    ''' {B,A} it reaches only 1. An empty rightLines with some code lines raises on rightLines(0)
    ''' and returns False.
    ''' </summary>
    Private Function _IsRightWith(codeLines As String(), rightLines As String()) As Boolean
        Dim clsResult As New clsResult()
        Try
            Dim pos As Integer = 0
            For Each line In codeLines
                If CompCode(line, rightLines(pos)) Then
                    pos = pos + 1
                    If pos >= rightLines.Length Then
                        Exit For
                    End If
                End If
            Next
            clsResult.AddResult(pos >= rightLines.Length)
        Catch ex As Exception
            clsResult.AddResult(False)
        End Try
        Return clsResult.IsRight
    End Function

End Class
