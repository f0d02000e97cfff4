' Handles one theme file in the Office document-themes folder for this question. After a project,
' AfterProject closes Office. While the exam runs, it moves the theme into the history backup;
' after the exam, it deletes the theme from the themes and Result folders. AfterClose deletes the
' theme again and, while the exam runs, also deletes the history copy that AfterProject made. Both
' methods build the same three paths and branch on fomExam.ExamEnd; they catch and drop every
' exception, so a failed copy or delete ends the method without notice.
Imports System.IO
Imports Microsoft.Office.Interop

Public Class Q2_20
    Inherits Q2_Pj7Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ220")

    ''' <summary>
    ''' History backup folder, shared by the copy in AfterProject and the delete in AfterClose.
    ''' </summary>
    Private strHistoryFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

    Private resultFolderPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
    ''' <summary>
    ''' Resolved once when the object is built, so AfterProject and AfterClose look in the same
    ''' themes folder.
    ''' </summary>
    Private docThemePath As String = clsMos.GetDocumentThemesPath(clsCommon.IsStoreOffice)

    Public Overrides Sub AfterProject(isTask As Boolean)
        MyBase.AfterProject(isTask)
        Try
            Dim exam As fomExam = fomExam
            Dim ThemeName As String = "清里高原荘.thmx"
            Dim docThemeFile As String = Path.Combine(Me.docThemePath, ThemeName)
            Dim historytheme As String = Path.Combine(strHistoryFolderPath, ThemeName)
            Dim resulttheme As String = Path.Combine(resultFolderPath, ThemeName)

            _App.CloseOffice(False)

            If exam.ExamEnd = False Then
                If File.Exists(docThemeFile) Then
                    ' The copy runs before the delete, so afterwards the theme exists only in the
                    ' history backup.
                    clsCommon.CopyFile(docThemeFile, historytheme)
                    clsCommon.DeleteFile(docThemeFile, 0)
                End If
            Else
                If File.Exists(docThemeFile) Then
                    clsCommon.DeleteFile(docThemeFile, 0)
                End If

                If File.Exists(resulttheme) Then
                    clsCommon.DeleteFile(resulttheme, 0)
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()
            Dim exam As fomExam = fomExam
            Dim ThemeName As String = "清里高原荘.thmx"
            Dim docThemeFile As String = Path.Combine(Me.docThemePath, ThemeName)
            Dim historytheme As String = Path.Combine(strHistoryFolderPath, ThemeName)
            Dim resulttheme As String = Path.Combine(resultFolderPath, ThemeName)

            _App.CloseOffice(False)

            If exam.ExamEnd = False Then
                If File.Exists(docThemeFile) Then
                    clsCommon.DeleteFile(docThemeFile, 0)
                End If

                If File.Exists(historytheme) Then
                    clsCommon.DeleteFile(historytheme, 0)
                End If
            Else
                If File.Exists(docThemeFile) Then
                    clsCommon.DeleteFile(docThemeFile, 0)
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        logger.Info("QE01")
        Try
            Dim doc As Word.Document = _Word.App.ActiveDocument

            ' This is the only check: the theme file must exist in the themes folder, and the open
            ' document's content is not inspected.
            result.AddResult(File.Exists(Path.Combine(clsMos.GetDocumentThemesPath(clsCommon.IsStoreOffice), "清里高原荘.thmx")))

            doc.UndoClear()
        Catch ex As Exception
            ' Any failure, including having no active document, counts as a wrong answer.
            result.AddResult(False)
        End Try

        logger.Info("QE02")
        Return result.IsRight
    End Function


End Class
