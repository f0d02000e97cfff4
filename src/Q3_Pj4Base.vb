' Before a quest opens, copies a saved theme fonts XML file into Office's theme fonts folder. It
' takes the file from the history backup folder while the exam runs, or from the work folder after
' it ends, and copies nothing when no saved file exists. The other hooks forward to the base
' class, and AfterProject closes Office first.
Imports System.IO
Imports Microsoft.Office.Interop

Public Class Q3_Pj4Base
    Inherits clsWordQuest
    Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)

            '作業フォルダパス
            Dim workFolderPath As String = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            '履歴フォルダパス
            Dim backupfolderpath As String = Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")

            Dim exam = fomExam

            ' 学生が保存した「みなと図書館.xml」が存在する時それを開く、しなければ配布ファイルを開く
            Dim fontName As String = "みなと図書館.xml"
            ' Theme Fonts folder under the document themes templates path, which IsStoreOffice
            ' selects.
            Dim fontPath As String = Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Fonts")

            Dim filePath As String = ""   'ファイルパス
            If exam.ExamEnd = False Then
                filePath = Path.Combine(backupfolderpath, fontName)   '履歴
            Else
                filePath = Path.Combine(workFolderPath, fontName)       '作業フォルダ
            End If
            ' There is no resource fallback here: a missing saved file leaves the theme fonts
            ' folder as it is.
            If File.Exists(filePath) Then
                clsCommon.CopyFile(filePath, Path.Combine(fontPath, fontName))   '復元されたファイルをコピー 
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
