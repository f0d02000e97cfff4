Imports log4net
Imports Word = Microsoft.Office.Interop.Word
''' <summary>
''' Question 2-03. It overrides only the preparation step.
''' </summary>
Public Class Q2_03 : Inherits Q2_Pj1Base
    Dim logger As ILog = LogManager.GetLogger("LQ203")

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Called before opening a project
    ''' </summary>
    ''' <param name="isTask">Task or Project</param>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try

            'Base Call
            MyBase.BeforeProject(isTask)

            ' The selection is moved only for task runs.
            If isTask = False Then Return

            'Base Call
            MyBase.BeforeProject(isTask)

            ' Move the selection in the Word document.
            Dim objWordSelection As Word.Selection = _Word.App.Selection
            objWordSelection.Move(1)

        Catch ex As Exception

        End Try
    End Sub

End Class
