' Before a document opens, makes sure the project's spreadsheet exists in the desktop study
' folder. For task 25 it also restores saved answer files into the study folder and, after a
' finished exam outside review, into the Result folder. Sources are the history backup folder
' while the exam runs and the study folder afterwards. The other overrides forward to the base
' class, AfterProject closes Office first, and every exception is swallowed without logging.
Imports System.IO
Imports log4net
Public Class Q5_Pj8Base
    Inherits clsWordQuest

#Region "開く 前処理"
    ''' <summary>
    ''' 開く 前処理
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)
            '問題の操作前状態をコピーする
            Dim sourcePath As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim historyPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
            Dim destPath As String = clsMosBase.GetResourcesFolderPath(5)

            Dim frmExam As fomExam
            frmExam = fomExam
            Dim AnswerDestPath As String = ""
            Dim AnswerOutputPath As String = ""
            ' The Result folder sits beside the study folder, inside the study documents folder.
            Dim ResultPath As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")           '結果ファイル保存用フォルダパス
            ' Created only while the exam is running; after it ends, a missing history folder
            ' stays missing.
            If Not frmExam.ExamEnd AndAlso Not Directory.Exists(historyPath) Then
                IO.Directory.CreateDirectory(historyPath)
            End If
            'モニター会員.xlsx
            Const CorrectFileName As String = "モニター会員.xlsx"
            Dim sourceFile As String = IO.Path.Combine(sourcePath, CorrectFileName)
            Dim OriginalDoc As String = IO.Path.Combine(destPath, CorrectFileName)
            ' sourceFile and OutputDocx are the same path, so each inner check below looks at the
            ' same file.
            Dim OutputDocx As String = IO.Path.Combine(sourcePath, CorrectFileName)
            Dim PreparationSourceFile As String = IO.Path.Combine(historyPath, CorrectFileName)
            ' Trace of the four branches: if the study copy already exists, nothing is copied. If
            ' it is missing, it is copied from the history backup when that exists, and otherwise
            ' from the resources copy. File.Copy here never overwrites.
            If IO.File.Exists(PreparationSourceFile) Then
                If IO.File.Exists(OutputDocx) Then
                    If Not IO.File.Exists(sourceFile) Then
                        File.Copy(OriginalDoc, sourceFile)
                    End If
                Else
                    If Not IO.File.Exists(sourceFile) Then
                        File.Copy(PreparationSourceFile, sourceFile)
                    End If
                End If
            Else
                If IO.File.Exists(OutputDocx) Then
                    If Not IO.File.Exists(sourceFile) Then
                        File.Copy(PreparationSourceFile, sourceFile)
                    End If
                Else
                    If Not IO.File.Exists(sourceFile) Then
                        File.Copy(OriginalDoc, sourceFile)
                    End If
                End If
            End If

            '人: 一括問題5-25
            '消された問題
            'モニター会員.xlsx
            '   *残りは削除されてる問題
            '      - PC上の"OFFICE操作前"　{デスクトップ}\MOS ExamFiles\モニター会員.xlsx
            If (Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse Me._ExamQuest.QuestNo = 25) Then
                ' There are three cases. While the exam is running, files come from history. After
                ' the exam ends outside review, they go to the study folder and also to Result.
                ' After it ends in review, only the study folder is used, and AnswerOutputPath
                ' stays empty.
                If Not frmExam.ExamEnd Then '試験完了していなければ
                    AnswerDestPath = IO.Path.Combine(historyPath, "5-25_files")
                ElseIf Not _IsReview Then
                    AnswerDestPath = IO.Path.Combine(sourcePath, "5-25_files")
                    AnswerOutputPath = IO.Path.Combine(ResultPath, "5-25_files")
                Else
                    AnswerDestPath = IO.Path.Combine(sourcePath, "5-25_files")
                End If
                If IO.Directory.Exists(AnswerDestPath) Then
                    ' Top-level files overwrite same-named files in the study folder. Unlike in
                    ' the folder loop, an error here ends the whole method.
                    For Each f As String In IO.Directory.GetFiles(AnswerDestPath)
                        IO.File.Copy(f, IO.Path.Combine(sourcePath, IO.Path.GetFileName(f)), True)
                    Next
                    For Each d As String In Directory.GetDirectories(AnswerDestPath)
                        Try
                            ' Each subfolder is restored as a same-named subfolder of the study
                            ' folder, overwriting existing files. The error is caught for each
                            ' folder, so the other folders are still tried.
                            My.Computer.FileSystem.CopyDirectory(d, IO.Path.Combine(sourcePath, IO.Path.GetFileName(d)), True)
                        Catch ex As Exception
                        End Try
                    Next
                End If
                ' An empty AnswerOutputPath makes Directory.Exists return false, so this copy
                ' happens only when the exam has ended outside review.
                If IO.Directory.Exists(AnswerOutputPath) Then
                    For Each f As String In IO.Directory.GetFiles(AnswerOutputPath)
                        ' Same pattern as above: files overwrite, and subfolders are restored
                        ' as same-named subfolders of Result with per-folder errors swallowed.
                        IO.File.Copy(f, IO.Path.Combine(ResultPath, IO.Path.GetFileName(f)), True)
                    Next
                    For Each d As String In Directory.GetDirectories(AnswerOutputPath)
                        Try
                            My.Computer.FileSystem.CopyDirectory(d, IO.Path.Combine(ResultPath, IO.Path.GetFileName(d)), True)
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "問題作成前処理"
    ''' <summary>
    ''' 問題作成前処理
    ''' </summary>
    ''' <param name="isTask"></param>
    ''' <remarks></remarks>
    Public Overrides Sub BeforeProject(ByVal isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "閉じる前処理"
    ''' <summary>
    ''' 閉じる前処理 ここから
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "問題作成後処理"
    ''' <summary>
    ''' 問題作成後処理
    ''' </summary>
    Public Overrides Sub AfterProject(ByVal isTask As Boolean)
        ' Closing Office sits outside the Try, so its exceptions reach the caller and skip the
        ' base AfterProject.
        Call _App.CloseOffice(False)
        Try
            MyBase.AfterProject(isTask)

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "閉じる後処理"
    ''' <summary>
    ''' 閉じる後処理
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()

        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
