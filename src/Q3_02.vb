' Handles the Normal.dotm swap for the 3-02 task and its cleanup on close. AfterProject closes
' Office and runs the base post-processing. When a task ran, it backs up the user's template into
' the history 3-02_Answer folder while the exam runs. It then copies in the 3-02 template chosen
' by the exam state, and after the exam removes the 3-02 folders. AfterClose drops the backup and
' the user's template.
Imports Microsoft.Office.Interop
Imports System.IO

Public Class Q3_02
    Inherits Q3_Pj1Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ302") 'ロガーの取得

    ''' <summary>
    ''' Study folder holding the 3-02 template copy used once the exam has ended.
    ''' </summary>
    Private path As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    ''' <summary>
    ''' History backup folder holding the 3-02 and 3-02_Answer copies made while the exam runs.
    ''' </summary>
    Private strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    Private resultPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

    ''' <summary>
    ''' 閉じた後処理
    ''' </summary>
    ''' <param name="isTask"></param>
    Public Overrides Sub AfterProject(isTask As Boolean)
        'アプリを閉じる
        _App.CloseOffice(False)
        ' Office is closed before the Try, so it is closed even when the base post-processing
        ' fails. Errors inside the Try are logged as text.
        Try
            'クエスト共通後処理
            MyBase.AfterProject(isTask)

            If isTask = True Then

                Dim examFomExam = fomExam


                'バックアップしたときの履歴を3-02,3-02_Answerに持つのを吸収　
                Dim strBotDotm As String = clsMos.GetTemplatesNormalFilePath(IsStoreOffice)
                Dim resultDir3_02 As String = System.IO.Path.Combine(resultPath, "3-02")
                Dim resultDirAns3_02 As String = System.IO.Path.Combine(resultPath, "3-02_Answer")
                Dim strHistoryDir3_02 As String = System.IO.Path.Combine(strHistoryFolderPath, "3-02")
                Dim strHistoryDirAns3_02 As String = System.IO.Path.Combine(strHistoryFolderPath, "3-02_Answer")

                'dotmのバックアップは3-02_Answerにある
                Dim strDotmSrc As String = ""
                ' During the exam, the current user template is backed up, overwriting any earlier
                ' backup of the same name.
                If examFomExam.ExamEnd = False Then
                    If System.IO.File.Exists(strBotDotm) = True Then
                        'バックアップ(念のため上書き)
                        Call CopyFile(strBotDotm, System.IO.Path.Combine(strHistoryDirAns3_02, "Normal.dotm"))
                    End If
                End If
                ' The source is the history 3-02 copy during the exam and the study folder's 3-02
                ' copy after it. A missing file leaves the user template as it is.
                If examFomExam.ExamEnd = False Then
                    strDotmSrc = System.IO.Path.Combine(strHistoryDir3_02, "Normal.dotm") 'ファイルが存在しないケースも把握
                Else
                    strDotmSrc = System.IO.Path.Combine(path, "3-02\Normal.dotm")
                End If

                If System.IO.File.Exists(strDotmSrc) = True Then
                    Call CopyFile(strDotmSrc, strBotDotm)
                End If
                ' After the exam, the four 3-02 folders under history and Result are deleted
                ' recursively.
                If examFomExam.ExamEnd = True Then
                    If System.IO.Directory.Exists(strHistoryDir3_02) = True Then
                        Directory.Delete(strHistoryDir3_02, True)
                    End If
                    If System.IO.Directory.Exists(strHistoryDirAns3_02) = True Then
                        Directory.Delete(strHistoryDirAns3_02, True)
                    End If
                    If System.IO.Directory.Exists(resultDir3_02) = True Then
                        Directory.Delete(resultDir3_02, True)
                    End If
                    If System.IO.Directory.Exists(resultDirAns3_02) = True Then
                        Directory.Delete(resultDirAns3_02, True)
                    End If
                End If
            End If
        Catch ex As Exception
            logger.Error(ex.ToString)
        End Try
    End Sub

    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()
            ' Runs outside review, in project review mode, or when question 2 is reviewed.
            If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 2 Then
                Dim strBotDotm As String = clsMos.GetTemplatesNormalFilePath(IsStoreOffice)
                Dim Path3_02 As String = System.IO.Path.Combine(strHistoryFolderPath, "3-02")
                Dim PathAns3_02 As String = System.IO.Path.Combine(strHistoryFolderPath, "3-02_Answer")
                'dotmのバックアップは3-02_Answerにある
                If System.IO.File.Exists(System.IO.Path.Combine(PathAns3_02, "Normal.dotm")) = True Then
                    System.IO.File.Delete(System.IO.Path.Combine(PathAns3_02, "Normal.dotm"))
                End If
                ' Whichever branch runs, the user's Normal.dotm is deleted; the history 3-02 copy
                ' is only tested here, not copied back.
                If System.IO.File.Exists(System.IO.Path.Combine(Path3_02, "Normal.dotm")) = True Then
                    System.IO.File.Delete(strBotDotm)
                Else
                    '3-02からは消した、3-02_Answerのコピーファイルは残している
                    System.IO.File.Delete(strBotDotm)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
