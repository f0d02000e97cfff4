''' <summary>
''' Passes each lifecycle step straight to clsWordQuest and discards any exception the base raises,
''' so no step reports an error to its caller. AfterProject additionally closes Office before the
''' base call, outside the guarded block.
''' </summary>
Public Class Q5_Pj2Base
    Inherits clsWordQuest

    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)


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
        'アプリケーションを閉じる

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
