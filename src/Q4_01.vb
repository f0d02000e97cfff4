' Moves the レシピ.xml file out of the Office Theme Fonts folder after quest work and clears it on
' close, in addition to Q4_Pj1Base's own steps. While the exam runs, AfterProject copies the file
' into the history backup folder and then deletes it from Theme Fonts. After the exam ends, it
' deletes the copy in the desktop Result folder instead. AfterClose deletes both the Theme Fonts
' copy and the backup copy, but only while the exam is still running. Exceptions are swallowed, so
' a failed copy or delete ends that step silently.
Imports log4net
Imports System.IO
Imports System.Xml
''' <summary>
''' Class Q4_01.
''' </summary>
''' <remarks></remarks>
Public Class Q4_01
    Inherits Q4_Pj1Base
    Dim logger As ILog = LogManager.GetLogger("LQ401")
    Dim studyPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
    ''' <summary>
    ''' Same backup folder the other quest classes build from clsMosBase.GetHistoyFolderPath; the
    ''' backup copy of レシピ.xml is kept here.
    ''' </summary>
    Dim strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    Dim resoucesPath As String = clsMosBase.GetResourcesFolderPath(4)
    Dim resultPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, "Result")
    ''' <summary>
    ''' The Theme Fonts folder under the document themes templates; its location depends on
    ''' clsCommon.IsStoreOffice.
    ''' </summary>
    Dim themeFontsPath As String = Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Fonts")


    ''' <summary>
    ''' Afters the project.
    ''' processing after end project
    ''' </summary>
    Public Overrides Sub AfterProject(ByVal isTask As Boolean)

        _App.CloseOffice(False)

        Try
            MyBase.AfterProject(isTask)
            _App.CloseOffice(False)

            With fomExam

                ' Task-level calls stop here; only the project-level call moves or deletes files.
                If isTask Then Return

                Dim fname As String = "レシピ.xml"
                Dim filePath As String = Path.Combine(strHistoryFolderPath, fname)

                If Not .ExamEnd Then
                    '3.Delete the file "レシピ.xml" in the %localappdata%\Microsoft\Templates\Document Themes\Theme Fonts folder.
                    If File.Exists(Path.Combine(themeFontsPath, fname)) Then
                        ' Copied before deletion, so the backup holds the version last present in
                        ' Theme Fonts.
                        clsCommon.CopyFile(Path.Combine(themeFontsPath, fname), filePath)
                        clsCommon.DeleteFile(Path.Combine(themeFontsPath, fname), 0)
                    End If
                End If

                If fomExam.ExamEnd Then
                    Dim checkfilePath As String = Path.Combine(resultPath, fname)
                    If File.Exists(checkfilePath) Then clsCommon.DeleteFile(checkfilePath, 0) 'delete file

                End If
            End With
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()

            With fomExam
                ' Runs in a live exam, in project review, or when reviewing quest 4.
                If (Not _IsReview) OrElse
                    fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse
                    _ExamQuest.QuestNo = 4 Then
                    Dim fname As String = "レシピ.xml"
                    Dim filePath As String = Path.Combine(strHistoryFolderPath, fname)
                    '2.Delete the file "レシピ.xml" in the %localappdata%\Microsoft\Templates\Document Themes\Theme Fonts folder.


                    '3.Delete the file "レシピ.xml" in the temp folder.
                    If Not .ExamEnd Then
                        ' Nothing is deleted here once the exam has ended.
                        If File.Exists(Path.Combine(themeFontsPath, fname)) Then clsCommon.DeleteFile(Path.Combine(themeFontsPath, fname), 0)
                        If File.Exists(Path.Combine(strHistoryFolderPath, fname)) Then clsCommon.DeleteFile(Path.Combine(strHistoryFolderPath, fname), 0)

                    End If
                End If
            End With
        Catch ex As Exception

        End Try
    End Sub

End Class
