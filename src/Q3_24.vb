' Manages a user-saved theme file across task steps and grades whether it exists. After a task,
' AfterProject closes Office. While the exam is running, it moves any theme file from the document
' themes folder into the backup history folder; after the exam ends, it deletes both the theme and
' its Result copy instead. AfterClose closes Office and deletes the theme, plus its backup while
' the exam is still running. Mark passes only if the theme file is present in the themes folder.
Imports System.IO
Imports Microsoft.Office.Interop

Public Class Q3_24
    Inherits Q3_Pj7Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ324")


    '履歴フォルダパス
    Private strHistoryFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
    'Result
    Private resultFolderPath As String = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

    ''' <summary>
    ''' Resolved once per instance, with IsStoreOffice selecting which themes folder is used; Mark
    ''' resolves the same path again on its own.
    ''' </summary>
    Private docThemePath As String = clsMos.GetDocumentThemesPath(clsCommon.IsStoreOffice)

    Public Overrides Sub AfterProject(isTask As Boolean)
        MyBase.AfterProject(isTask)

        If (isTask) Then
            Try
                Dim exam = fomExam
                Dim themeName = "参加者募集.thmx"
                Dim themeFilePath = Path.Combine(docThemePath, themeName)
                Dim backupFilePath = Path.Combine(strHistoryFolderPath, themeName)
                Dim resultFilePath = Path.Combine(resultFolderPath, themeName)
                _App.CloseOffice(False)
                If (exam.ExamEnd = False) Then
                    If (File.Exists(themeFilePath)) Then
                        ' Copy then delete acts as a move, so the themes folder no longer holds
                        ' this file when the next step starts.
                        clsCommon.CopyFile(themeFilePath, backupFilePath)
                        clsCommon.DeleteFile(themeFilePath, 0)
                    End If
                Else
                    If (File.Exists(themeFilePath)) Then clsCommon.DeleteFile(themeFilePath, 0)
                    If (File.Exists(resultFilePath)) Then clsCommon.DeleteFile(resultFilePath, 0)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()

            Dim exam = fomExam
            Dim themeName = "参加者募集.thmx"
            Dim themeFilePath = Path.Combine(docThemePath, themeName)
            Dim backupFilePath = Path.Combine(strHistoryFolderPath, themeName)
            Dim resultFilePath = Path.Combine(resultFolderPath, themeName)
            _App.CloseOffice(False)
            ' While the exam runs, AfterClose also removes the backup made by AfterProject; after
            ' the exam, only the themes-folder copy is removed.
            If (exam.ExamEnd = False) Then
                If (File.Exists(themeFilePath)) Then clsCommon.DeleteFile(themeFilePath, 0)
                If (File.Exists(backupFilePath)) Then clsCommon.DeleteFile(backupFilePath, 0)
            Else
                If (File.Exists(themeFilePath)) Then clsCommon.DeleteFile(themeFilePath, 0)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Function Mark() As Boolean

        Dim Result = New clsResult

        logger.Info("QE01")

        Try
            ' The check is only whether the theme file exists on disk, not which theme the open
            ' document uses; UndoClear then empties the document's undo history.
            Dim objDoc As Word.Document = _Word.App.ActiveDocument

            ' テーマを参加者募集にする
            Result.AddResult(File.Exists(Path.Combine(clsMos.GetDocumentThemesPath(clsCommon.IsStoreOffice), "参加者募集.thmx")))
            objDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            Result.AddResult(False)
        End Try

        logger.Info("QE02")

        Return Result.IsRight

    End Function

End Class
