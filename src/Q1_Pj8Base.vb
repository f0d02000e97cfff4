''' <summary>
''' Adds no file preparation of its own. Every step defers to clsWordQuest and swallows its errors.
''' </summary>
Public Class Q1_Pj8Base	'Study
	Inherits clsWordQuest

	Public Sub New()
	End Sub

	''' <summary>
	''' 開く直前に変数の書き換えを行う
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
		Try
			MyBase.BeforeOpen(isRestore)

		Catch ex As Exception
			'error in this method...do nothing
		End Try
	End Sub

	''' <summary>
	''' 使用するリソース
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub BeforeProject(ByVal isTask As Boolean)
		Try
			MyBase.BeforeProject(isTask)
		Catch ex As Exception
			'error in this method...do nothing
		End Try
	End Sub

	''' <summary>
	''' 前準備
	''' </summary>
	Public Overrides Sub BeforeClose()
		Try
			MyBase.BeforeClose()
		Catch ex As Exception
			'error in this method...do nothing
		End Try
	End Sub

	''' <summary>
	''' リソースが操作してもreadonly扱いの場合の解除
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub AfterProject(ByVal isTask As Boolean)
		' Word is closed outside the Try. An error here reaches the caller and skips
		' MyBase.AfterProject.
		_App.CloseOffice(False)
		Try
			MyBase.AfterProject(isTask)
		Catch ex As Exception
			'error in this method...do nothing
		End Try
	End Sub

	Public Overrides Sub AfterClose()
		Try
			MyBase.AfterClose()
		Catch ex As Exception
			'error in this method...do nothing
		End Try
	End Sub
End Class
