' Post-processing and cleanup for the task reviewed as question 5, which works on the document
' linked to 会社情報.docx. When a task ran, AfterProject moves that file from the study folder into
' the history backup while the exam runs. It then closes Office and restores DontUpdateLinks from
' this task's Shift-JIS value file. AfterClose deletes the study-folder file and its backup, so
' the backup lives only between the two calls. Check_Link reports whether any inline shape links
' to that file.
Imports Microsoft.Office.Interop
Imports System.Windows
Imports System.Threading
Imports System.IO
Imports System.Security.AccessControl
Imports Microsoft.Win32
Imports Microsoft.Office.Core

Public Class Q3_05
    Inherits Q3_Pj1Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ305") 'ロガーの取得
    Private path As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    Private strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    Private resultPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

    Public Overrides Sub AfterProject(isTask As Boolean)
        'ここではwordを閉じない　フィールド更新時間が必要なため
        Try
            If isTask = True Then

                Dim examFomExam = fomExam

                'Word文章が修正されている場合は設問１で修正前のファイルをバックアップ、設問５で結果ファイルにもどす
                Dim strWord As String = System.IO.Path.Combine(path, "会社情報.docx")
                Dim strWordHistory As String = System.IO.Path.Combine(strHistoryFolderPath, "会社情報.docx")
                Dim strWordResult As String = System.IO.Path.Combine(resultPath, "会社情報.docx")

                ' Only while the exam runs is the file backed up and then deleted from the study
                ' folder; after the exam it stays in place.
                If examFomExam.ExamEnd = False Then
                    'オープンしているので一度クローズしないとコピーやデリートができない
                    _App.CloseOffice(False)

                    If System.IO.File.Exists(strWord) = True Then
                        '待ち時間
                        System.Threading.Thread.Sleep(2000)
                        CopyFile(strWord, strWordHistory)
                        DeleteFile(strWord, 0)
                    End If
                End If

                'そしてここで必ずクローズする(クローズしないと引き継げない)
                _App.CloseOffice(False)

                'ファイルでバックアップしたレジストリをもとに戻す
                Dim strRegistryFile As String = "user_regiq3-1-5moto_DontUpdateLinks.txt"
                ' The value file location follows the exam state: the history folder during the
                ' exam, the study folder after it. With no file, the option is left alone.
                Dim strRegistryFilePath As String = ""
                If examFomExam.ExamEnd = False Then
                    strRegistryFilePath = System.IO.Path.Combine(strHistoryFolderPath, strRegistryFile)
                Else
                    strRegistryFilePath = System.IO.Path.Combine(path, strRegistryFile)
                End If
                If System.IO.File.Exists(strRegistryFilePath) = True Then
                    Dim sr As New System.IO.StreamReader(strRegistryFilePath, System.Text.Encoding.GetEncoding("shift_jis"))
                    Dim strRegistryValue As String = sr.ReadToEnd()
                    sr.Close()
                    ' The whole file text is written as a DWord under the Office options key.
                    clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "DontUpdateLinks", strRegistryValue, RegistryValueKind.DWord)
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()
            ' Runs outside review, in project review mode, or when question 5 is reviewed. Each
            ' delete is preceded by a two-second pause.
            If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 5 Then
                '3-01でコピーした文書のケースを吸収(テストモードでないので力づく)
                Dim strWord As String = System.IO.Path.Combine(path, "会社情報.docx")
                Dim strWordHistory As String = System.IO.Path.Combine(strHistoryFolderPath, "会社情報.docx")
                Dim strWordResult As String = System.IO.Path.Combine(resultPath, "会社情報.docx")
                If System.IO.File.Exists(strWord) = True Then
                    '待ち時間
                    System.Threading.Thread.Sleep(2000)
                    DeleteFile(strWord, 0)
                End If

                'バックアップしたものは当然消す
                If System.IO.File.Exists(strWordHistory) = True Then
                    '待ち時間
                    System.Threading.Thread.Sleep(2000)
                    DeleteFile(strWordHistory, 0)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns True at the first inline shape whose link source file name is 会社情報.docx. Returns
    ''' False when there are no inline shapes or none match. There is no Try here, so exceptions
    ''' reach the caller.
    ''' </summary>
    Private Function Check_Link(sLinkID As String) As Boolean
        '引数としてリンクのIDを受け取る
        Dim doc As Word.Document = _Word.App.ActiveDocument
        Dim blnR As Boolean = False

        For ix = 1 To doc.InlineShapes.Count

            If IsNothing(doc.InlineShapes(ix).LinkFormat.SourceName) = False Then
                If doc.InlineShapes(ix).LinkFormat.SourceName = "会社情報.docx" Then
                    '上記の会社情報と同じであれば True
                    blnR = True
                    Exit For
                End If
            End If
        Next

        Return blnR

    End Function

End Class
