' Swaps the user's Normal.dotm around the 3-06 task and restores it on close. AfterProject closes
' Office and, while the exam runs, backs up the current template into the history 3-06_Answer
' folder. It then copies in the 3-06 template chosen by the exam state, and after the exam deletes
' the 3-06 folders. AfterClose deletes that backup and copies the history 3-06 template back when
' one exists.
Imports Microsoft.Office.Interop
Imports System.IO

Public Class Q3_06
    Inherits Q3_Pj2Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ306") 'ロガーの取得
    ''' <summary>
    ''' Runs on every call whatever isTask is. There is no Try, so any file error reaches the
    ''' caller.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        '後処理
        Dim examFomExam = fomExam
        Dim path As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim resultPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
        '次の作業に共通dotmを引き継ぐのでここでクローズ
        _App.CloseOffice(False)
        'バックアップしたときの履歴を3-06,3-06_Answerに持つのを吸収　
        Dim strBotDotm As String = clsMos.GetTemplatesNormalFilePath(IsStoreOffice)
        Dim resultDir3_06 As String = System.IO.Path.Combine(resultPath, "3-06")
        Dim resultDirAns3_06 As String = System.IO.Path.Combine(resultPath, "3-06_Answer")
        Dim strHistoryDir3_06 As String = System.IO.Path.Combine(strHistoryFolderPath, "3-06")
        Dim strHistoryDirAns3_06 As String = System.IO.Path.Combine(strHistoryFolderPath, "3-06_Answer")

        'dotmのバックアップは3-06_Answerにある
        If System.IO.File.Exists(strBotDotm) = True Then
            If examFomExam.ExamEnd = False Then
                'バックアップ(念のため上書き)
                Call CopyFile(strBotDotm, System.IO.Path.Combine(strHistoryDirAns3_06, "Normal.dotm"))
            End If
        End If

        Dim strDotmSrc As String = ""
        ' The source is the history 3-06 copy during the exam and the study folder's 3-06 copy
        ' after it. If that file is missing, the user template is not replaced.
        If examFomExam.ExamEnd = False Then
            strDotmSrc = System.IO.Path.Combine(strHistoryDir3_06, "Normal.dotm") 'ファイルが存在しないケースも把握
        Else
            strDotmSrc = System.IO.Path.Combine(path, "3-06\Normal.dotm")
        End If

        If System.IO.File.Exists(strDotmSrc) = True Then
            Call CopyFile(strDotmSrc, strBotDotm)
        End If
        ' After the exam, the 3-06 and 3-06_Answer folders under history and Result are removed
        ' recursively.
        If examFomExam.ExamEnd = True Then
            If System.IO.Directory.Exists(strHistoryDir3_06) = True Then
                Directory.Delete(strHistoryDir3_06, True)
            End If
            If System.IO.Directory.Exists(strHistoryDirAns3_06) = True Then
                Directory.Delete(strHistoryDirAns3_06, True)
            End If
            If System.IO.Directory.Exists(resultDir3_06) = True Then
                Directory.Delete(resultDir3_06, True)
            End If
            If System.IO.Directory.Exists(resultDirAns3_06) = True Then
                Directory.Delete(resultDirAns3_06, True)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Base close handling runs outside the Try, so its errors propagate; later errors are
    ''' swallowed.
    ''' </summary>
    Public Overrides Sub AfterClose()
        MyBase.AfterClose()
        Try
            Dim path As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            Dim strBotDotm As String = clsMos.GetTemplatesNormalFilePath(IsStoreOffice)
            Dim Path3_06 As String = System.IO.Path.Combine(strHistoryFolderPath, "3-06")
            Dim PathAns3_06 As String = System.IO.Path.Combine(strHistoryFolderPath, "3-06_Answer")
            'dotmのバックアップは3-06_Answerにある
            If System.IO.File.Exists(System.IO.Path.Combine(PathAns3_06, "Normal.dotm")) = True Then
                System.IO.File.Delete(System.IO.Path.Combine(PathAns3_06, "Normal.dotm"))
            End If
            ' Without a history 3-06 copy, the user template is left as it is.
            If System.IO.File.Exists(System.IO.Path.Combine(Path3_06, "Normal.dotm")) = True Then
                CopyFile(System.IO.Path.Combine(Path3_06, "Normal.dotm"), strBotDotm)
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
