' Base class for this project's Word questions. Before a question opens, it restores the
' theme-font file レシピ.xml into Word's Theme Fonts folder: from the history backup while the exam
' is running, or from the study folder after it ends. The other lifecycle overrides call the base
' implementation and ignore any exception. AfterProject also closes Office without saving before
' the base runs.
Imports System.IO
Imports MOS365.clsCommon
Imports MOS365.clsMos
Imports MOS365.clsXml
Imports MOS365.clsWord
Imports MOS365.clsMosBase

Public Class Q4_Pj1Base
    Inherits clsWordQuest
    ''' <summary>
    ''' These paths are computed once, when the instance is created, from the shared folder
    ''' settings.
    ''' </summary>
    Private studyFolderPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)    'デスクトップ\ドキュメント
    Private strHistoryFolderPath As String = Path.Combine(GetHistoyFolderPath(), "backup")
    Private resoucesPath As String = GetResourcesFolderPath(4)
    Private filepath As String = Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Fonts")

    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)
            Dim exam = fomExam
            ' The restore runs outside review, in project review mode, or when question 4 itself
            ' is reviewed.
            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 4 Then
                Dim namthm = "レシピ.xml"
                Dim histfile1 = Path.Combine(strHistoryFolderPath, namthm)

                Dim resultFilePath = Path.Combine(studyFolderPath, namthm)    'デスクトップ\ドキュメント
                If Not exam.ExamEnd Then
                    ' A missing source file is skipped, leaving the Theme Fonts folder as it is.
                    If File.Exists(histfile1) Then
                        CopyFile(histfile1, Path.Combine(filepath, namthm))
                    End If
                Else
                    If File.Exists(resultFilePath) Then
                        CopyFile(resultFilePath, Path.Combine(filepath, namthm))
                    End If
                End If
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
        ' Office is closed outside the Try, so the base AfterProject runs after Word has released
        ' its files.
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
