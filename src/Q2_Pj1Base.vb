' Base for project 1 questions that prepares Word's Normal template and building block file before
' the exam opens, and wraps the other clsWordQuest lifecycle steps. Saved copies are read from the
' history backup while the exam runs, or from the study folder once it has ended, and are copied
' into Word's own locations. Every override swallows exceptions from the base call, and
' AfterProject closes Office first.
Imports WD = Microsoft.Office.Interop.Word
Imports System.Threading

Public Class Q2_Pj1Base
    Inherits clsWordQuest

    Public Sub New()
        MyBase.New()
    End Sub
    'テスト開始前に実行する関数
    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        ' Any failure in the steps below ends BeforeOpen silently and leaves the later copies
        ' undone.
        Try
            MyBase.BeforeOpen(isRestore)

            Dim strBaseHistoryFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
            Dim strResourceFolderPath As String = clsMosBase.GetResourcesFolderPath(2)
            Dim frmExam As fomExam = fomExam
            ' Template work runs outside review, in project review mode, or when reviewing
            ' question 1.
            If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 1 Then
                Dim sfile As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
                Dim strNormalFolderPath As String = ""
                Dim strNormalAnswerFolderPath As String = ""

                ' While the exam is running the saved copies live in the history backup; after it
                ' ends they are read from the study folder.
                If frmExam.ExamEnd = False Then
                    strNormalFolderPath = IO.Path.Combine(strHistoryFolderPath, "2-01")
                    strNormalAnswerFolderPath = IO.Path.Combine(strHistoryFolderPath, "2-01_Answer")
                Else
                    strNormalFolderPath = IO.Path.Combine(strBaseHistoryFolderPath, "2-01")
                    strNormalAnswerFolderPath = IO.Path.Combine(strBaseHistoryFolderPath, "2-01_Answer")
                End If
                If IO.Directory.Exists(strNormalFolderPath) = False Then
                    IO.Directory.CreateDirectory(strNormalFolderPath)
                End If
                If IO.Directory.Exists(strNormalAnswerFolderPath) = False Then
                    IO.Directory.CreateDirectory(strNormalAnswerFolderPath)
                End If

                ' A saved Normal.dotm replaces Word's template; with none saved, the current
                ' template is saved first, so the next call restores it.
                If IO.File.Exists(IO.Path.Combine(strNormalFolderPath, "Normal.dotm")) Then
                    clsCommon.CopyFile(IO.Path.Combine(strNormalFolderPath, "Normal.dotm"), sfile)
                ElseIf IO.File.Exists(sfile) Then
                    clsCommon.CopyFile(sfile, IO.Path.Combine(strNormalFolderPath, "Normal.dotm"))

                End If

                ' Runs after the step above, so an answer copy, when present, overwrites whatever
                ' was just restored.
                If IO.File.Exists(IO.Path.Combine(strNormalAnswerFolderPath, "Normal.dotm")) Then
                    clsCommon.CopyFile(IO.Path.Combine(strNormalAnswerFolderPath, "Normal.dotm"), sfile)
                End If

            End If

            ' Building block work runs outside review, in project review mode, or when reviewing
            ' question 2.
            If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 2 Then
                'ビルディングブロックの回答・設問ファイルをコピーする
                Dim file As String = "Building Blocks Taiken.dotx"
                Dim buildingfile As String = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), file)
                Dim sfilePath As String = IO.Path.Combine(strResourceFolderPath, file)
                Dim dfilePath As String = ""

                If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 2 Then
                    If frmExam.ExamEnd = False Then
                        dfilePath = IO.Path.Combine(strHistoryFolderPath, file)
                    Else
                        dfilePath = IO.Path.Combine(strBaseHistoryFolderPath, file)
                    End If
                    ' A saved copy always replaces Word's file, while the resource copy is used
                    ' only when Word has no file yet; each copy is followed by a 2000 ms pause.
                    If IO.File.Exists(dfilePath) Then
                        clsCommon.CopyFile(dfilePath, buildingfile)
                        Thread.Sleep(2000)
                    Else
                        If IO.File.Exists(buildingfile) = False Then
                            clsCommon.CopyFile(sfilePath, buildingfile)
                            Thread.Sleep(2000)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    'タスク開始前に実行する関数
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)

        Catch ex As Exception

        End Try
    End Sub

    'プロジェクト終了前に実行する関数
    Public Overrides Sub BeforeClose()

        Try
            MyBase.BeforeClose()

        Catch ex As Exception

        End Try
    End Sub

    'タスク終了後実行
    Public Overrides Sub AfterProject(isTask As Boolean)
        ' Closing Office sits outside the Try, so an error here leaves the method before the base
        ' AfterProject runs.
        _App.CloseOffice(False)

        Try
            MyBase.AfterProject(isTask)

        Catch ex As Exception

        End Try
    End Sub


    '終了後実行
    Public Overrides Sub AfterClose()

        Try
            MyBase.AfterClose()

        Catch ex As Exception

        End Try
    End Sub
End Class
