' Before a quest opens, restores the user's Normal.dotm template from a snapshot kept in a 3-06
' folder, or takes that snapshot if none exists, and then applies any answer snapshot from
' 3-06_Answer. The snapshot folders sit in the history backup folder while the exam runs and in
' the work folder after it ends. The other hooks forward to the base class, and AfterProject
' closes Office first.
Imports System.IO
Imports Microsoft.Office.Interop

Public Class Q3_Pj2Base
    Inherits clsWordQuest
    ''' <summary>
    ''' Unlike Q3_Pj1Base, this restore runs on every open regardless of review mode or quest
    ''' number.
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)

            '作業フォルダパス
            Dim workFolderPath As String = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            '履歴フォルダパス
            Dim backupfolderpath As String = Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")

            Dim exam = fomExam

            '標準のテンプレートファイル（Normal.dotm）を解析用文書フォルダに復元
            Dim stdTemplateFilePath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
            Dim backupStdTemplateFilePath As String = ""
            Dim backupStdTemplateFilePathAns As String = ""
            If exam.ExamEnd = False Then
                backupStdTemplateFilePath = Path.Combine(backupfolderpath, "3-06")
                backupStdTemplateFilePathAns = Path.Combine(backupfolderpath, "3-06_Answer")
            Else
                backupStdTemplateFilePath = Path.Combine(workFolderPath, "3-06")
                backupStdTemplateFilePathAns = Path.Combine(workFolderPath, "3-06_Answer")
            End If
            If Not Directory.Exists(backupStdTemplateFilePath) Then Directory.CreateDirectory(backupStdTemplateFilePath)
            If Not Directory.Exists(backupStdTemplateFilePathAns) Then Directory.CreateDirectory(backupStdTemplateFilePathAns)

            ' Example: on the first open no snapshot exists, so the live template is saved into
            ' 3-06; on later opens that saved file is copied back over the live one, undoing the
            ' user's template changes.
            If File.Exists(Path.Combine(backupStdTemplateFilePath, "Normal.dotm")) Then   '履歴ファイルを戻す
                clsCommon.CopyFile(Path.Combine(backupStdTemplateFilePath, "Normal.dotm"), stdTemplateFilePath)
            Else   　　　　　　　　　　                  '今の状態を履歴に保存する              
                If File.Exists(stdTemplateFilePath) Then
                    clsCommon.CopyFile(stdTemplateFilePath, Path.Combine(backupStdTemplateFilePath, "Normal.dotm"))
                End If
            End If
            ' Runs after the baseline step, so an answer snapshot, when present, is what the live
            ' template ends up as.
            If File.Exists(Path.Combine(backupStdTemplateFilePathAns, "Normal.dotm")) Then
                clsCommon.CopyFile(Path.Combine(backupStdTemplateFilePathAns, "Normal.dotm"), stdTemplateFilePath)
            End If

        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)
        Catch ex As Exception
        End Try
    End Sub
    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub AfterProject(isTask As Boolean)
        _App.CloseOffice(False)
        Try
            MyBase.AfterProject(isTask)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()
        Catch ex As Exception
        End Try
    End Sub

End Class
