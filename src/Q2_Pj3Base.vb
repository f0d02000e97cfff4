' Base for project 3 questions that adds nothing to clsWordQuest except swallowing exceptions from
' each lifecycle call and closing Office at the start of AfterProject, before the base step runs.
Imports WD = Microsoft.Office.Interop.Word

Public Class Q2_Pj3Base
    Inherits clsWordQuest

    Public Sub New()
        MyBase.New()
    End Sub
    'テスト開始前に実行する関数
    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)

        Catch ex As Exception
        End Try
    End Sub

    'タスク開始前に実行する関数
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)

        Catch ex As Exception
        End Try
    End Sub

    'プロジェクト終了前に実行する関数
    Public Overrides Sub BeforeClose()

        Try
            MyBase.BeforeClose()

        Catch ex As Exception
        End Try
    End Sub

    'タスク終了後実行
    Public Overrides Sub AfterProject(isTask As Boolean)
        ' Outside the Try: a failure here propagates and the base AfterProject is never called.
        _App.CloseOffice(False)

        Try
            MyBase.AfterProject(isTask)

        Catch ex As Exception
        End Try
    End Sub


    '終了後実行
    Public Overrides Sub AfterClose()

        Try
            MyBase.AfterClose()

        Catch ex As Exception
        End Try
    End Sub
End Class
