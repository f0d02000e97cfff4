' Prepares and cleans up a Word mail merge task with no grading of its own. In task mode
' BeforeProject attaches a sheet of the workbook in the current study folder as the active
' document's data source and ignores any error. AfterProject closes Office, then deletes the
' copied workbook from the study folder.
Imports log4net
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Public Class Q3_10
    Inherits Q3_Pj3Base

    Private logger As ILog = LogManager.GetLogger("LQ310")
    Public Sub New()
        MyBase.New()
    End Sub


    Public Overrides Sub BeforeProject(isTask As Boolean)
        MyBase.BeforeProject(isTask)

        If isTask Then
            Try
                Dim mailMerge As Word.MailMerge = _Word.App.ActiveDocument.MailMerge
                Dim mikeiFile As String = IO.Path.Combine(StudyCurrentFolderPath, "森のみどり会名簿.xlsx")
                mailMerge.OpenDataSource(mikeiFile, SQLStatement:="SELECT * FROM [名簿$]")
            Catch ex As Exception

            End Try
        End If


    End Sub
    Public Overrides Sub AfterProject(isTask As Boolean)
        If isTask Then
            Dim mikeiFile As String = IO.Path.Combine(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                                 clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName), "森のみどり会名簿.xlsx")
            Dim exm As fomExam = My.Forms.fomExam

            ' Office is closed before the workbook is deleted, and the delete runs only if the
            ' file exists.
            _App.CloseOffice(False)
            If IO.File.Exists(mikeiFile) Then
                clsCommon.DeleteFile(mikeiFile, 0)
            End If
        End If


    End Sub


End Class
