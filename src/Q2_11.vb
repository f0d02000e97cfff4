' Manages a theme-font file and the Normal.dotm template around an exercise. BeforeProject places
' the font file in Word's theme fonts folder, taken from the backup folder when fomExam.ExamEnd is
' False or from the study folder otherwise. AfterProject moves it back to backup or deletes it,
' then swaps Normal.dotm with the 2-12 copies, and AfterClose removes leftovers. Mark grades the
' theme-font XML. The lifecycle methods swallow exceptions, so a failed copy leaves the files as
' they were at that point.
Imports Word = Microsoft.Office.Interop.Word

Public Class Q2_11
    Inherits Q2_Pj5Base
    Private logger As log4net.ILog
    Sub New()
        logger = log4net.LogManager.GetLogger("LQ211")
    End Sub

    ''' <summary>
    ''' The base setup also runs inside the Try, so any exception ends the method silently and
    ''' nothing is copied.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)
            Dim studyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            ' Word文書作成フォルダーパス
            Dim parentPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")

            With fomExam
                Dim fpath As String = clsMos.GetDocumentThemesThemeFontsPath(clsCommon.IsStoreOffice)
                Dim fname As String = "保養所.xml"
                Dim newFilePath As String = IO.Path.Combine(fpath, fname)
                Dim forwordFilePath As String = IO.Path.Combine(parentPath, fname)
                Dim firstWordFilePath As String = IO.Path.Combine(studyFolderPath, fname)
                ' When ExamEnd is False, the copy saved in backup is restored; otherwise the study
                ' folder's copy is used. If the chosen source is absent, whatever is already in
                ' the theme folder stays.
                If .ExamEnd = False Then
                    If IO.File.Exists(forwordFilePath) Then
                        clsCommon.CopyFile(forwordFilePath, newFilePath)
                    End If
                Else
                    If IO.File.Exists(firstWordFilePath) Then
                        clsCommon.CopyFile(firstWordFilePath, newFilePath)
                    End If
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub
    Public Overrides Sub AfterProject(isTask As Boolean)
        ' 終了時に確実に閉じる（戻りでもエラーになってしまうため（あと、メッセージ BOX は表示されない））
        _App.CloseOffice(False)
        Try
            MyBase.AfterProject(isTask)

            With fomExam
                Dim studyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
                ' Worddata作成フォルダーパス
                Dim parentPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
                ' Result
                Dim resultFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
                ' 終了時に確実に閉じる（戻りでもエラーになってしまうため（あと、メッセージ BOX は表示されない））
                _App.CloseOffice(False)


                ' テーマのフォントのコピーファイル情報
                Dim fpath As String = clsMos.GetDocumentThemesThemeFontsPath(clsCommon.IsStoreOffice)
                Dim fname As String = "保養所.xml"
                Dim newFilePath As String = IO.Path.Combine(fpath, fname)
                Dim forwordFilePath As String = IO.Path.Combine(parentPath, fname)
                Dim firstFilePath As String = IO.Path.Combine(resultFolderPath, fname)
                Dim deleteFilePath As String = IO.Path.Combine(fpath, fname)

                ' When ExamEnd is False, the working file is copied to backup and removed, so
                ' BeforeProject can restore it. When ExamEnd is True, the Result copy and the
                ' theme-folder file are deleted and no backup is made.
                If .ExamEnd = False Then
                    If IO.File.Exists(newFilePath) Then
                        ' 途中の場合はバックアップフォルダにコピーとフォントファイルを削除する
                        clsCommon.CopyFile(newFilePath, forwordFilePath)
                        clsCommon.DeleteFile(newFilePath, 0)
                    End If
                Else
                    If IO.File.Exists(firstFilePath) Then
                        ' 最後の場合は全てのファイルを削除する
                        clsCommon.DeleteFile(firstFilePath, 0)
                    End If
                    If IO.File.Exists(newFilePath) Then
                        clsCommon.DeleteFile(newFilePath, 0)
                    End If
                    If IO.File.Exists(deleteFilePath) Then
                        clsCommon.DeleteFile(deleteFilePath, 0)
                    End If
                End If

                ' Task calls stop here. Q2_12.AfterProject carries the same Normal.dotm steps but
                ' runs them only when isTask is True.
                If isTask Then Return

                ' Normal.dotmファイルの移行
                Dim normalfp As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
                Dim forwardPath As String = IO.Path.Combine(resultFolderPath, "2-12")
                Dim nextPath As String = IO.Path.Combine(resultFolderPath, "2-12_Answer")
                Dim forwardBackupPath As String = IO.Path.Combine(parentPath, "2-12")
                Dim backupPath As String = IO.Path.Combine(parentPath, "2-12_Answer")
                Dim copyFilePath As String = ""

                ' The current Normal.dotm is saved into backup\2-12_Answer before the copy below
                ' overwrites it. Without this step the template would be replaced with no copy
                ' kept.
                If .ExamEnd = False AndAlso IO.File.Exists(normalfp) Then
                    clsCommon.CopyFile(normalfp, IO.Path.Combine(backupPath, "Normal.dotm"))
                End If
                ' The replacement comes from backup\2-12 when ExamEnd is False, or from the study
                ' folder's 2-12 subfolder otherwise. A missing source leaves Normal.dotm
                ' unchanged.
                If .ExamEnd = False Then
                    copyFilePath = IO.Path.Combine(forwardBackupPath, "Normal.dotm")
                Else
                    copyFilePath = IO.Path.Combine(studyFolderPath, "2-12\Normal.dotm")
                End If
                If IO.File.Exists(copyFilePath) Then
                    clsCommon.CopyFile(copyFilePath, normalfp)
                End If
                ' Once the exam has ended, all four 2-12 folders, in backup and in Result, are
                ' deleted recursively with their contents.
                If .ExamEnd = True Then
                    If IO.Directory.Exists(forwardBackupPath) Then
                        IO.Directory.Delete(forwardBackupPath, True)
                    End If
                    If IO.Directory.Exists(backupPath) Then
                        IO.Directory.Delete(backupPath, True)
                    End If
                    If IO.Directory.Exists(forwardPath) Then
                        IO.Directory.Delete(forwardPath, True)
                    End If
                    If IO.Directory.Exists(nextPath) Then
                        IO.Directory.Delete(nextPath, True)
                    End If
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Each cleanup block runs outside review mode, in project review mode, or when the reviewed
    ''' question matches its number: 11 for the font files and 12 for Normal.dotm.
    ''' </summary>
    Public Overrides Sub AfterClose()
        Dim studyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        ' Worddata作成フォルダーパス
        Dim parentPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")

        Try
            MyBase.AfterClose()

            ' テーマのフォントファイルパス
            If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 11 Then
                Dim fontFilePath As String = IO.Path.Combine(clsMos.GetDocumentThemesThemeFontsPath(clsCommon.IsStoreOffice), "保養所.xml")
                Dim firstfontFilePath As String = IO.Path.Combine(parentPath, "保養所.xml")
                If IO.File.Exists(fontFilePath) Then
                    clsCommon.DeleteFile(fontFilePath, 0)
                End If
                If IO.File.Exists(firstfontFilePath) Then
                    clsCommon.DeleteFile(firstfontFilePath, 0)
                End If
            End If


            If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 12 Then
                ' Normal.dotmファイルパス
                Dim tmpfp As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
                Dim forwardPath As String = IO.Path.Combine(parentPath, "2-12")
                Dim backupPath As String = IO.Path.Combine(parentPath, "2-12_Answer")
                ' The saved answer template is deleted, then the copy in backup\2-12 is written
                ' over the live Normal.dotm.
                If IO.File.Exists(IO.Path.Combine(backupPath, "Normal.dotm")) Then
                    clsCommon.DeleteFile(IO.Path.Combine(backupPath, "Normal.dotm"), 0)
                End If
                If IO.File.Exists(IO.Path.Combine(forwardPath, "Normal.dotm")) Then
                    clsCommon.CopyFile(IO.Path.Combine(forwardPath, "Normal.dotm"), tmpfp)
                End If

            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The major Latin typeface must be Arial and the East Asian typeface must match the expected
    ''' name. An empty folder path returns False at once, which skips the QE02 log line.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim res As New clsResult

        logger.Info("QE01")
        Try
            Dim fp As String = clsMos.GetDocumentThemesThemeFontsPath(clsCommon.IsStoreOffice)
            Dim xmlDoc As New Xml.XmlDocument
            Dim nt As Xml.XmlNameTable
            Dim nsmgr As Xml.XmlNamespaceManager
            With xmlDoc
                nt = .NameTable
                nsmgr = New Xml.XmlNamespaceManager(nt)
                clsXml.AddNamespace(nsmgr)
            End With
            Dim ap As Word.Application = _Word.App
            Dim ActDoc As Word.Document = ap.ActiveDocument

            If fp.Length <= 0 Then
                Return False
            End If

            ' With the named file present, two results are added. If a font node is missing,
            ' SelectSingleNode returns Nothing and the attribute access throws, which adds False.
            If IO.File.Exists(IO.Path.Combine(fp, "保養所.xml")) Then
                xmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(fp, "保養所.xml")))
                Dim mf As Xml.XmlNode = xmlDoc.SelectSingleNode("//a:majorFont/a:latin", nsmgr)
                res.AddResult(mf.Attributes("typeface").Value = "Arial")
                mf = xmlDoc.SelectSingleNode("//a:majorFont/a:ea", nsmgr)
                res.AddResult(mf.Attributes("typeface").Value = "游ゴシック")
            Else
                If IO.Directory.GetFiles(fp).Length > 0 Then
                    Dim cnt As Integer = 0

                    ' Each matching file is scored on its own: cnt counts the two font matches and
                    ' is reset to 0 unless both hold. For example, a file with Arial but another
                    ' East Asian font scores 1, is reset, and the next file is tried. The
                    ' unanchored pattern also matches longer names that contain it.
                    For Each sf As String In IO.Directory.GetFiles(fp)
                        Dim fi As New IO.FileInfo(sf)
                        If System.Text.RegularExpressions.Regex.IsMatch(fi.Name, "ユーザー定義 [0-9]+.xml") Then
                            xmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(fp, fi.Name)))
                            If xmlDoc.SelectSingleNode("//a:majorFont/a:latin", nsmgr).Attributes("typeface").Value = "Arial" Then
                                cnt += 1
                            End If
                            If xmlDoc.SelectSingleNode("//a:majorFont/a:ea", nsmgr).Attributes("typeface").Value = "游ゴシック" Then
                                cnt += 1
                            End If
                            If cnt = 2 Then
                                Exit For
                            Else
                                cnt = 0
                            End If
                        End If
                    Next
                    res.AddResult(cnt = 2)
                Else
                    res.AddResult(False)
                End If
            End If

            '1.ドキュメントを処理ロジックで実行後、操作を元に戻す
            ActDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            res.AddResult(False)
        End Try
        logger.Info("QE02")
        Return res.IsRight

    End Function
End Class
