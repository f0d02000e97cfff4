Imports System.IO

''' <summary>
''' Class Q3_Pj7Base.
''' </summary>
''' <remarks></remarks>
Public Class Q3_Pj7Base
    Inherits clsWordQuest
    ''' <summary>
    ''' These paths are built when the object is created, not on each call.
    ''' </summary>
    Dim studyPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                      _StudyDocumentsFolderName,
                                      _StudyFolderName)
    Dim strHistoryFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    ''' <summary>
    ''' The theme folder depends on whether Office is the store edition.
    ''' </summary>
    Dim docThemePath As String = clsMos.GetDocumentThemesPath(clsCommon.IsStoreOffice)

    ''' <summary>
    ''' Befores the open.
    ''' processing step before start MOS exam
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)

            With fomExam
                ' Runs on a normal run, in project review, or when reviewing quest 24.
                If (Not _IsReview) OrElse
                    fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse
                    _ExamQuest.QuestNo = 24 Then
                    Dim fname As String = "参加者募集.thmx"
                    Dim filePath As String = Path.Combine(docThemePath, fname)
                    Dim filePath2 As String = ""

                    ' Office is closed before the theme file is overwritten.
                    _App.CloseOffice(False)
                    ' The theme is restored from the history backup during the exam, and from the
                    ' study folder after the exam ends.
                    If Not .ExamEnd Then
                        filePath2 = Path.Combine(strHistoryFolderPath, fname)
                    Else
                        filePath2 = Path.Combine(studyPath, fname)
                    End If
                    ' Without a saved copy, the installed theme is left as it is.
                    If File.Exists(filePath2) Then

                        'Restore file theme
                        clsCommon.CopyFile(filePath2, filePath)
                    End If
                End If
            End With

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Befores the project.
    ''' processing before start project
    ''' </summary>
    Public Overrides Sub BeforeProject(ByVal isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Befores the close. Need use ShowResult method show mark
    ''' processing before close MOS exam
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try

            MyBase.BeforeClose()

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Afters the project.
    ''' processing after end project
    ''' </summary>
    Public Overrides Sub AfterProject(ByVal isTask As Boolean)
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
