' Moves the 問い合わせ.docx working file and Word's Normal.dotm template between the desktop study
' folder, the history backup folder and the Result folder, and restores the DontUpdateLinks Office
' option from a saved text file. BeforeProject puts the document on the desktop. It prefers the
' copy that AfterProject backed up in an earlier session over the resource original. AfterProject
' either backs the document up (exam not ended) or relinks the answer document and saves it into
' Result (exam ended), then restores Normal.dotm and, for non-task calls only, the registry value.
' AfterClose restores Normal.dotm from backup and deletes the document copies.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports log4net
Public Class Q4_10
    Inherits Q4_Pj3Base
    ''' <summary>
    ''' Logger named LQ410; only the catch in AfterProject writes to it, while BeforeProject and
    ''' AfterClose drop their exceptions.
    ''' </summary>
    Dim logger As ILog = LogManager.GetLogger("LQ410")
    Public Sub New()
        '____________________________________________________________
        '機能：コンストラクタ
        '____________________________________________________________

    End Sub

    ''' <summary>
    ''' The base preparation runs for every call, but only non-task calls go on to place a working
    ''' copy of 問い合わせ.docx in the desktop study folder.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        ' Exceptions are caught here and dropped without logging.
        Try
            MyBase.BeforeProject(isTask)
            If isTask Then
                Return
            End If
            Dim fom As fomExam = fomExam
            Dim dirDesktopStudy = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim dirHistoryBackup = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
            Dim dirResourcesStudy = clsMosBase.GetResourcesFolderPath(4)
            Dim fileMatome = IO.Path.Combine(dirDesktopStudy, "問い合わせ.docx")
            Dim fileMatomeOrg = IO.Path.Combine(dirResourcesStudy, "問い合わせ.docx")
            Dim fileMatomeBackup = IO.Path.Combine(dirHistoryBackup, "問い合わせ.docx")
            ' With backup\問い合わせ.docx present, that saved copy is used. Once AfterClose has deleted
            ' it, the copy under GetResourcesFolderPath(4) is used instead.
            If IO.File.Exists(fileMatomeBackup) Then
                CopyFile(fileMatomeBackup, fileMatome)
            Else
                CopyFile(fileMatomeOrg, fileMatome)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' isTask selects the path: task calls skip the document handling and the registry restore, but
    ''' still close Office and restore Normal.dotm.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        Try
            Dim fom As fomExam = fomExam
            Dim dirDesktopStudy = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim dirHistoryBackup = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
            Dim dirResultStudy = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
            ' OPEN状態の回答ファイルの保存
            If Not isTask Then
                Dim fileMatome = IO.Path.Combine(dirDesktopStudy, "問い合わせ.docx")
                Dim fileMatomeBackup = IO.Path.Combine(dirHistoryBackup, "問い合わせ.docx")
                ' Exam not ended: the desktop document is copied into the history backup and
                ' removed from the desktop, so the next BeforeProject brings it back. Office is
                ' closed first so Word has released the file before it is copied.
                If Not fom.ExamEnd Then
                    If IO.File.Exists(fileMatome) Then
                        _App.CloseOffice(False)
                        CopyFile(fileMatome, fileMatomeBackup)  '       デスクトップからのファイルコピー
                        System.Threading.Thread.Sleep(2000) '       コピー後にファイル削除するとエラーになることを防ぐ
                        DeleteFile(fileMatome, 0)
                    End If
                Else
                    ' Exam ended: the active document is treated as the answer. The first inline
                    ' shape linked to 問い合わせ.docx is repointed to the Result copy, refreshed, and
                    ' the document is saved into Result. If no shape matches, nothing is saved.
                    Dim doc As Word.Document
                    doc = _Word.App.ActiveDocument
                    Dim i As Integer
                    For i = 1 To doc.InlineShapes.Count
                        ' LinkFormat and SourceName are both tested for Nothing before the name
                        ' comparison, so only shapes that carry link data are compared.
                        If Not IsNothing(doc.InlineShapes.Item(i).LinkFormat) AndAlso
                            Not IsNothing(doc.InlineShapes.Item(i).LinkFormat.SourceName) AndAlso
                            doc.InlineShapes.Item(i).LinkFormat.SourceName = "問い合わせ.docx" Then
                            doc.InlineShapes.Item(i).LinkFormat.SourceFullName = IO.Path.Combine(dirResultStudy, "問い合わせ.docx")
                            doc.InlineShapes.Item(i).LinkFormat.Update()
                            Dim fileName As String = "mogi4-project3.docx"
                            ' Non-random runs save as mogi4-project3.docx. Random runs add the
                            ' ProjectIndex prefix, so index 3 gives 3_mogi4-project3.docx, and any
                            ' unprefixed file left in Result is deleted so that only the prefixed
                            ' copy remains.
                            If _ExamQuest.IsRandom = False Then
                                _App.SaveFile(fileName,
                                    IO.Path.Combine(dirResultStudy, fileName))
                            Else
                                Dim saveFileName As String = IO.Path.Combine(dirResultStudy, _ExamQuest.ProjectIndex & "_" & fileName)
                                _App.SaveFile(fileName,
                                    saveFileName)
                                If IO.File.Exists(IO.Path.Combine(dirResultStudy, fileName)) Then
                                    DeleteFile(IO.Path.Combine(dirResultStudy, fileName), 0)
                                End If
                            End If
                            ' Only the first matching shape is handled.
                            Exit For
                        End If
                    Next
                    _App.CloseOffice(False)
                End If
            End If
            ' Office is closed here on every path, task or not, before the Normal.dotm copies
            ' below.
            _App.CloseOffice(False)
            'Normalファイル復旧
            Dim fileNormalOrg As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
            Dim resultDir = IO.Path.Combine(dirResultStudy, "4-10")
            Dim resultAnswerDir = IO.Path.Combine(dirResultStudy, "4-10_Answer")
            Dim backupDir = IO.Path.Combine(dirHistoryBackup, "4-10")
            Dim backupAnswerDir = IO.Path.Combine(dirHistoryBackup, "4-10_Answer")
            'Normalファイルが正常に存在する模擬試験（中断ではない）は回答フォルダに待避する
            Dim fileNormal As String = ""
            ' While the exam is not ended, the user's current Normal.dotm is kept in
            ' backup\4-10_Answer before it is overwritten. File.Copy throws if that folder does
            ' not exist, and the catch then skips every later step.
            If IO.File.Exists(fileNormalOrg) AndAlso Not fom.ExamEnd Then
                System.IO.File.Copy(fileNormalOrg, System.IO.Path.Combine(backupAnswerDir, "Normal.dotm"), True)
            End If
            ' Source for restoring Normal.dotm: backup\4-10 while the exam is open, the desktop
            ' study 4-10 folder once it has ended. If the chosen file is missing, the live
            ' template is left unchanged.
            If Not fom.ExamEnd Then
                fileNormal = IO.Path.Combine(backupDir, "Normal.dotm")
            Else
                fileNormal = IO.Path.Combine(dirDesktopStudy, "4-10\Normal.dotm")
            End If
            If IO.File.Exists(fileNormal) Then
                System.IO.File.Copy(fileNormal, fileNormalOrg, True)
            End If
            ' After the exam ends, both 4-10 backup folders and both 4-10 Result folders are
            ' removed with everything in them.
            If fom.ExamEnd Then
                If IO.Directory.Exists(backupDir) Then
                    IO.Directory.Delete(backupDir, True)
                End If
                If IO.Directory.Exists(backupAnswerDir) Then
                    IO.Directory.Delete(backupAnswerDir, True)
                End If
                If IO.Directory.Exists(resultDir) Then
                    IO.Directory.Delete(resultDir, True)
                End If
                If IO.Directory.Exists(resultAnswerDir) Then
                    IO.Directory.Delete(resultAnswerDir, True)
                End If
            End If
            'タスクの場合ここまで
            If isTask Then
                Return
            End If
            'レジストリファイルの復旧
            Dim fileName4 As String = "user_regiq4-3-4moto_DontUpdateLinks.txt"
            Dim fileReg = ""
            If fom.ExamEnd = False Then
                fileReg = IO.Path.Combine(dirHistoryBackup, fileName4)
            Else
                fileReg = IO.Path.Combine(dirDesktopStudy, fileName4)
            End If
            If IO.File.Exists(fileReg) Then
                ' The file's whole text, read as Shift_JIS, is passed as the DWord value of
                ' DontUpdateLinks under OfficeOptionsKey. The file comes from the history backup
                ' before the exam ends and from the desktop study folder after it ends.
                Dim sr As New IO.StreamReader(fileReg, System.Text.Encoding.GetEncoding("shift_jis"))
                Dim reg = sr.ReadToEnd
                sr.Close()
                SetRegValue(clsMos.OfficeOptionsKey, "DontUpdateLinks", reg, Microsoft.Win32.RegistryValueKind.DWord)
            End If
            ' After the exam ends, any copy of the registry text file in Result is removed.
            If fom.ExamEnd Then
                'resultにレジストリファイルがある場合は削除
                Dim fileReg4 = IO.Path.Combine(dirResultStudy, fileName4)
                If IO.File.Exists(fileReg4) Then
                    DeleteFile(fileReg4, 0)
                End If
            End If
        Catch ex As Exception
            logger.Error(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the base AfterClose and closes Office, then deletes the saved answer Normal.dotm and
    ''' copies backup\4-10\Normal.dotm back over the live template. Both document copies are deleted
    ''' unless a review is running in a mode other than Project. Exceptions inside the Try are
    ''' dropped.
    ''' </summary>
    Public Overrides Sub AfterClose()

        MyBase.AfterClose()
        Dim dirDesktopStudy = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim dirResourcesStudy As String = clsMosBase.GetResourcesFolderPath(4)
        Dim dirHistoryBackup As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
        _App.CloseOffice(False)
        Try
            'Normalテンプレートは学習・模擬試験の実行前に強制的に置き換えているため、
            'ここでは本問に関する部分のみ置換。
            Dim fileNormalOrg As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
            Dim backupDir = IO.Path.Combine(dirHistoryBackup, "4-10")
            Dim backupAnswerDir = IO.Path.Combine(dirHistoryBackup, "4-10_Answer")
            If IO.File.Exists(IO.Path.Combine(backupAnswerDir, "Normal.dotm")) Then
                IO.File.Delete(IO.Path.Combine(backupAnswerDir, "Normal.dotm"))
            End If
            If IO.File.Exists(IO.Path.Combine(backupDir, "Normal.dotm")) Then
                System.IO.File.Copy(IO.Path.Combine(backupDir, "Normal.dotm"), fileNormalOrg, True)
            End If
            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                Dim fileMatome = IO.Path.Combine(dirDesktopStudy, "問い合わせ.docx")
                Dim fileMatomeBackup = IO.Path.Combine(dirHistoryBackup, "問い合わせ.docx")
                If IO.File.Exists(fileMatome) Then
                    IO.File.Delete(fileMatome)
                End If
                If IO.File.Exists(fileMatomeBackup) Then
                    IO.File.Delete(fileMatomeBackup)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
