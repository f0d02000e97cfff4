' Pass-through lifecycle overrides: each calls the base implementation inside a Try with an empty
' Catch, so exceptions from the base are dropped without logging. AfterProject also closes Office
' before the base call.
Imports log4net
Public Class Q5_Pj6Base
    Inherits clsWordQuest

#Region "開く 前処理"
    ''' <summary>
    ''' 開く 前処理
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
        Try
            ' No task-specific restore is done here; opening relies wholly on the base
            ' preparation.
            MyBase.BeforeOpen(isRestore)

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "問題作成前処理"
    ''' <summary>
    ''' 問題作成前処理
    ''' </summary>
    ''' <param name="isTask"></param>
    ''' <remarks></remarks>
    Public Overrides Sub BeforeProject(ByVal isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "閉じる前処理"
    ''' <summary>
    ''' 閉じる前処理 ここから
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "問題作成後処理"
    ''' <summary>
    ''' 問題作成後処理
    ''' </summary>
    Public Overrides Sub AfterProject(ByVal isTask As Boolean)
        ' Called outside the Try, so an exception from closing Office propagates and the base
        ' AfterProject is skipped.
        Call _App.CloseOffice(False)
        Try
            MyBase.AfterProject(isTask)

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "閉じる後処理"
    ''' <summary>
    ''' 閉じる後処理
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()

        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
