''' <summary>
''' Manages the Office VBAWarnings registry value for this task and, outside single-task runs, the
''' Normal.dotm template cleanup of task 2-17. AfterProject closes Office and then takes one of
''' three paths, chosen by the exam form's NoScoringEnd and ExamEnd flags. It either saves the
''' current VBAWarnings value to a backup text file and forces it to 2, or it sets it from a backup
''' file. AfterClose forces the value to 2 again and restores the 2-17 template, skipping each part
''' when a review session targets another question. Mark passes only when VBAWarnings reads back as
''' 3.
''' </summary>
Public Class Q2_15
    Inherits Q2_Pj6Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ215") 'ロガー

    Public Overrides Sub AfterProject(ByVal isTask As Boolean)
        Dim objStudyFolderPath As String = System.IO.Path.Combine(
            System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
            clsMos._StudyDocumentsFolderName,
            clsMos._StudyFolderName)
        ' Backups live under the history folder's backup subfolder, with one subfolder per task
        ' number such as 2-15 or 2-17.
        Dim objBackupFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim objResultFolderPath As String = System.IO.Path.Combine(
            System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
            clsMos._StudyDocumentsFolderName,
            "Result")
        Dim strFolderPath As String = ""
        Dim normalFilePath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        Dim objMain As fomExam = fomExam
        '退避フォルダーの作成
        If System.IO.Directory.Exists(objBackupFolderPath) = False Then
            ' The backup root is created only while ExamEnd is False. Once the exam has ended, the
            ' branches below only read backups, copy from the study folder or delete folders.
            If objMain.ExamEnd = True Then
            Else
                System.IO.Directory.CreateDirectory(objBackupFolderPath)
            End If
        End If
        ' Office is closed before any registry or template change, so the steps below run with
        ' Word shut.
        _App.CloseOffice(False)
        Dim strUser_Q216FilePath As String = "user_regiq2-6-1.txt"
        Dim strQ216FilePath As String = "regiq2-6-1.txt"
        ' Both 2-15 backup files sit in the backup folder's 2-15 subfolder. The current value is
        ' written to regiq2-6-1.txt, while both restoring branches read user_regiq2-6-1.txt.
        Dim strBackup_Q216FolderPath As String = System.IO.Path.Combine(objBackupFolderPath, "2-15")
        Dim strStudy_Q216FolderPath As String = System.IO.Path.Combine(objStudyFolderPath, "2-15")
        Dim strBackup_Q216FilePath As String = System.IO.Path.Combine(strBackup_Q216FolderPath, strQ216FilePath)
        Dim strBackup_user_Q216FilePath As String = System.IO.Path.Combine(strBackup_Q216FolderPath, strUser_Q216FilePath)
        ' Read before any branch changes it, so a backup written below holds the value as it was
        ' when this task ended.
        Dim vbaWarnings As Object = clsCommon.GetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings")

        ' There are three cases. With NoScoringEnd the value is set from the user backup file.
        ' While the exam is running the current value is saved and 2 is forced. After the exam has
        ' ended the value is set from the backup file and the 2-15 result folder is also removed.
        If (objMain.NoScoringEnd = True) Then
            Dim strQ216Mecro As String = ""
            If (System.IO.File.Exists(strBackup_user_Q216FilePath)) Then
                ' The file is read as Shift_JIS text. A missing or empty file leaves strQ216Mecro
                ' empty, which falls back to 2 below.
                Using sr As New System.IO.StreamReader(strBackup_user_Q216FilePath, System.Text.Encoding.GetEncoding("shift_jis"))
                    strQ216Mecro = sr.ReadToEnd()
                    sr.Close()
                End Using
            End If
            If (String.IsNullOrEmpty(strQ216Mecro)) Then
                clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", 2, Microsoft.Win32.RegistryValueKind.DWord)
            Else
                ' The file's text is passed as the DWord data, so a file containing "3" sets the
                ' value 3.
                clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", strQ216Mecro, Microsoft.Win32.RegistryValueKind.DWord)
            End If
        ElseIf (objMain.ExamEnd = False) Then
            If System.IO.Directory.Exists(strBackup_Q216FolderPath) = False Then
                System.IO.Directory.CreateDirectory(strBackup_Q216FolderPath)
            End If
            ' CLng turns the registry object into a whole number written as text, so a DWord 1 is
            ' written as "1". When the value is missing no backup file is written.
            If Not IsNothing(vbaWarnings) Then
                ' Passing False for append overwrites any earlier backup rather than adding to it.
                Using sw As New System.IO.StreamWriter(strBackup_Q216FilePath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                    sw.Write(CLng(vbaWarnings))
                    sw.Close()
                End Using
            End If
            ' The value is forced to 2 whether or not a backup was written.
            clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", 2, Microsoft.Win32.RegistryValueKind.DWord)
        Else
            Dim strQ216Mecro As String = ""
            If (System.IO.File.Exists(strBackup_user_Q216FilePath)) Then
                Using sr As New System.IO.StreamReader(strBackup_user_Q216FilePath, System.Text.Encoding.GetEncoding("shift_jis"))
                    strQ216Mecro = sr.ReadToEnd()
                    sr.Close()
                End Using
            End If
            If (String.IsNullOrEmpty(strQ216Mecro)) Then
                clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", 2, Microsoft.Win32.RegistryValueKind.DWord)
            Else
                clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", strQ216Mecro, Microsoft.Win32.RegistryValueKind.DWord)
            End If
            ' The 2-15 result folder is deleted recursively only in this ended-exam branch.
            strFolderPath = System.IO.Path.Combine(objResultFolderPath, "2-15")
            If System.IO.Directory.Exists(strFolderPath) = True Then
                System.IO.Directory.Delete(strFolderPath, True)
            End If
        End If

        ' In a project-level run the 2-17 template steps happen here. Q2_17.AfterProject performs
        ' the same steps itself when isTask is True.
        If isTask = False Then
            'Q2-17の後処理
            Dim strBackup_Q217FolderPath As String = System.IO.Path.Combine(objBackupFolderPath, "2-17")
            Dim strBackup_Q217Answer_FolderPath As String = System.IO.Path.Combine(objBackupFolderPath, "2-17_Answer")
            Dim strResult_Q217Answer_FolderPath As String = System.IO.Path.Combine(objResultFolderPath, "2-17_Answer")
            Dim studyNormal As String = ""
            ' While the exam runs, the current Normal.dotm is saved to 2-17_Answer before being
            ' overwritten below. File.Copy does not create folders, so 2-17_Answer must already
            ' exist.
            If objMain.ExamEnd = False Then
                If System.IO.File.Exists(normalFilePath) Then
                    System.IO.File.Copy(normalFilePath, System.IO.Path.Combine(strBackup_Q217Answer_FolderPath, "Normal.dotm"), True)
                End If
            End If
            ' The source template is the 2-17 backup while the exam runs, or the copy in the study
            ' folder's 2-17 subfolder once it has ended. If the chosen file is missing, the user
            ' template is left unchanged.
            If objMain.ExamEnd = False Then
                studyNormal = System.IO.Path.Combine(strBackup_Q217FolderPath, "Normal.dotm")
            Else
                studyNormal = System.IO.Path.Combine(objStudyFolderPath, "2-17\Normal.dotm")
            End If
            If (System.IO.File.Exists(studyNormal)) Then
                System.IO.File.Copy(studyNormal, normalFilePath, True)
            End If
            strFolderPath = System.IO.Path.Combine(objResultFolderPath, "2-17")

            ' After the exam ends, both 2-17 backup folders and both 2-17 result folders are
            ' removed recursively, so nothing remains for a later restore.
            If objMain.ExamEnd = True Then
                If System.IO.Directory.Exists(strBackup_Q217FolderPath) = True Then
                    System.IO.Directory.Delete(strBackup_Q217FolderPath, True)
                End If
                If System.IO.Directory.Exists(strBackup_Q217Answer_FolderPath) = True Then
                    System.IO.Directory.Delete(strBackup_Q217Answer_FolderPath, True)
                End If
                If System.IO.Directory.Exists(strFolderPath) = True Then
                    System.IO.Directory.Delete(strFolderPath, True)
                End If
                If System.IO.Directory.Exists(strResult_Q217Answer_FolderPath) = True Then
                    System.IO.Directory.Delete(strResult_Q217Answer_FolderPath, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restores state after the document closes, in two independent blocks for 2-15 and 2-17. In a
    ''' review session each block runs only when the review covers the whole project or that
    ''' question number.
    ''' </summary>
    Public Overrides Sub AfterClose()
        Dim objStudyFolderPath As String = System.IO.Path.Combine(
                    System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory),
                    clsMos._StudyDocumentsFolderName,
                    clsMos._StudyFolderName)
        Dim objBackupFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim normalFilePath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        Dim objResultFolderPath As String = System.IO.Path.Combine(
            System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
            clsMos._StudyDocumentsFolderName,
            "Result")
        Dim objMain As fomExam = fomExam
        ' Any exception is logged and skips the remaining restore steps.
        Try
            '復習モードの場合、復習対象になっていないものはバックアップから戻さない
            If (_IsReview AndAlso fomExam.ReviewMode <> fomExam.ReviewModes.Project AndAlso _ExamQuest.QuestNo <> 15) Then
            Else
                'Q2-15の後処理
                Dim strUser_Q214FilePath As String = "regiq2-6-1.txt"
                ' Deletes regiq2-6-1.txt from the 2-15 backup folder, then forces VBAWarnings to
                ' 2. This block reads no backup value back.
                Dim strBackup_userQ214FilePath As String = System.IO.Path.Combine(System.IO.Path.Combine(objBackupFolderPath, "2-15"), strUser_Q214FilePath)
                If System.IO.File.Exists(strBackup_userQ214FilePath) Then
                    System.IO.File.Delete(strBackup_userQ214FilePath)
                End If
                clsCommon.SetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings", 2, Microsoft.Win32.RegistryValueKind.DWord)
            End If
            '復習モードの場合、復習対象になっていないものはバックアップから戻さない
            If (_IsReview AndAlso fomExam.ReviewMode <> fomExam.ReviewModes.Project AndAlso _ExamQuest.QuestNo <> 17) Then
            Else
                Dim strBackup_Q217FolderPath As String = System.IO.Path.Combine(objBackupFolderPath, "2-17")
                Dim strBackup_Q217Answer_FolderPath As String = System.IO.Path.Combine(objBackupFolderPath, "2-17_Answer")
                Dim strResult_Q217FolderPath As String = System.IO.Path.Combine(objResultFolderPath, "2-17")
                Dim strResult_Q217Answer_FolderPath As String = System.IO.Path.Combine(objResultFolderPath, "2-17_Answer")
                ' The saved answer template is discarded, and the 2-17 backup template is copied
                ' over the user template through clsCommon.CopyFile. Each step runs only if its
                ' source file exists.
                If System.IO.File.Exists(System.IO.Path.Combine(strBackup_Q217Answer_FolderPath, "Normal.dotm")) Then
                    System.IO.File.Delete(System.IO.Path.Combine(strBackup_Q217Answer_FolderPath, "Normal.dotm"))
                End If
                If System.IO.File.Exists(System.IO.Path.Combine(strBackup_Q217FolderPath, "Normal.dotm")) Then
                    clsCommon.CopyFile(System.IO.Path.Combine(strBackup_Q217FolderPath, "Normal.dotm"), normalFilePath)
                End If
                ' Folder removal happens only once the exam has ended, matching the cleanup in
                ' AfterProject.
                If objMain.ExamEnd = True Then
                    If System.IO.Directory.Exists(strBackup_Q217FolderPath) Then
                        System.IO.Directory.Delete(strBackup_Q217FolderPath, True)
                    End If
                    If System.IO.Directory.Exists(strBackup_Q217Answer_FolderPath) Then
                        System.IO.Directory.Delete(strBackup_Q217Answer_FolderPath, True)
                    End If
                    If System.IO.Directory.Exists(strResult_Q217FolderPath) Then
                        System.IO.Directory.Delete(strResult_Q217FolderPath, True)
                    End If
                    If System.IO.Directory.Exists(strResult_Q217Answer_FolderPath) Then
                        System.IO.Directory.Delete(strResult_Q217Answer_FolderPath, True)
                    End If
                End If
            End If
        Catch ex As Exception
            logger.Error(ex.ToString)
        End Try
    End Sub
    Protected Overrides Function Mark() As Boolean
        Dim clsResult As New clsResult() ' 第1引数に判定結果を入れる　

        logger.Info("QE01") '規定のログを出力。プロジェクト名（プロジェクトID) + テスト項目（試験カテゴリ + a）
        Try

            Dim objDoc As Word.Document = _Word.App.ActiveDocument

            ' A missing value adds a failure, and Equals matches only an Integer 3. Any other
            ' value or type adds no result at all from this check.
            Dim vbaWarnings As Object = clsCommon.GetRegValue(clsMos.OfficeSecurityKey, "VBAWarnings")
            If IsNothing(vbaWarnings) Then
                clsResult.AddResult(False)
            ElseIf vbaWarnings.Equals(3) Then
                clsResult.AddResult(True)
            End If

            ' The undo history is cleared only when the read above succeeded, since an exception
            ' jumps straight to the catch.
            objDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            clsResult.AddResult(False)
        End Try

        logger.Info("QE02")
        Return clsResult.IsRight
    End Function
End Class
