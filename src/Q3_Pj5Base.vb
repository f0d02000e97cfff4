Option Strict Off

Imports Microsoft.Office.Interop

''' <summary>
''' Class Q3_Pj5Base.
''' </summary>
''' <remarks></remarks>
Public Class Q3_Pj5Base
    Inherits clsWordQuest

    ''' <summary>
    ''' Befores the open.
    ''' processing step before start MOS exam
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
        ' Any exception from the base step is swallowed, so a failed preparation never stops the
        ' exam from opening.
        Try
            MyBase.BeforeOpen(isRestore)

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

        ' Office is closed outside the Try, so an exception here reaches the caller and the base
        ' cleanup is skipped.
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
