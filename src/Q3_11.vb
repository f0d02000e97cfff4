Imports log4net
Imports System.Xml
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Public Class Q3_11
    Inherits Q3_Pj4Base


    Private logger As ILog = LogManager.GetLogger("LQ311")
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Runs outside review, or when a whole project is reviewed. Both the theme font file and its
    ''' backup are deleted with no new backup taken.
    ''' </summary>
    Public Overrides Sub AfterClose()
        MyBase.AfterClose()

        ' In single-question review mode this condition fails and both files stay where they are,
        ' so reviewing one question does not remove the theme font file.
        If _IsReview = False OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project Then
            Dim themeFontFileName As String = "みなと図書館.xml"
            ' The Theme Fonts folder sits under a templates path chosen by whether Office is the
            ' store edition, so both installs go through the same code.
            Dim themeFontFolder As String = IO.Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Fonts")
            Dim studyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                             clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim QFile As String
            Dim afterFile As String
            Dim resultFile As String
            ' This backup folder under the history folder is where AfterProject copies the theme
            ' font file while an exam is still running.
            Dim rirekiFolder As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

            'オフィスがcloaseしない場合があるので　テンプレートファイルを削除する。その前にbackupする。
            QFile = IO.Path.Combine(themeFontFolder, themeFontFileName)
            afterFile = IO.Path.Combine(rirekiFolder, themeFontFileName)

            ' File.Delete raises when the folder is missing, so checking Exists first keeps a
            ' missing Theme Fonts or backup folder from stopping the close.
            If IO.File.Exists(QFile) Then
                IO.File.Delete(QFile)
            End If


            ' Removing this backup means a copy saved by an earlier AfterProject call does not
            ' survive this close.
            If IO.File.Exists(afterFile) Then
                IO.File.Delete(afterFile)
            End If

        End If


    End Sub
    ''' <summary>
    ''' Cleanup runs only when isTask is False.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        If isTask = False Then


            Dim studyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                             clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim rirekiFolder As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            Dim themeFontFolder As String = IO.Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Fonts")
            Dim themeFontFileName As String = "みなと図書館.xml"
            Dim exm As fomExam = My.Forms.fomExam

            Dim QFile As String = IO.Path.Combine(themeFontFolder, themeFontFileName)
            Dim afterFile As String = IO.Path.Combine(rirekiFolder, themeFontFileName)
            ' The Result folder beside the study folder on the desktop may hold a file of the same
            ' name, which is removed only after the exam has ended.
            Dim resultFile As String = IO.Path.Combine(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                                clsMos._StudyDocumentsFolderName, "Result"),
                                                themeFontFileName)
            ' Office is asked to close before any file work, and the steps below go ahead whether
            ' or not it actually closed.
            _App.CloseOffice(False)

            'オフィスがcloaseしない場合があるので　テンプレートファイルを削除する。その前にbackupする。
            If exm.ExamEnd = False Then
                If IO.File.Exists(IO.Path.Combine(themeFontFolder, themeFontFileName)) Then
                    clsCommon.CopyFile(IO.Path.Combine(themeFontFolder, themeFontFileName), afterFile)
                    IO.File.Delete(IO.Path.Combine(themeFontFolder, themeFontFileName))
                End If

            Else
                If IO.File.Exists(resultFile) Then
                    IO.File.Delete(resultFile)
                End If
            End If

            ' This covers the exam-ended path, where the branch above left the theme font file in
            ' place.
            If IO.File.Exists(IO.Path.Combine(themeFontFolder, themeFontFileName)) Then
                IO.File.Delete(IO.Path.Combine(themeFontFolder, themeFontFileName))
            End If
        End If


    End Sub
End Class
