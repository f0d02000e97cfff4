''' <summary>
''' Makes sure two documents are in the study folder before a Word study question opens, and passes
''' every other lifecycle step to clsWordQuest with exceptions suppressed. BeforeOpen runs the base
''' step, then copies one document from resources and the other from the history backup folder. Each
''' copy is made only when the study folder lacks that file, so work already there is kept.
''' AfterProject closes Office before its base step.
''' </summary>
Public Class Q1_Pj7Base	'Study
	Inherits clsWordQuest

	Public Sub New()
	End Sub

	'-----------------------------------------------------------------------
	'   描　述：instruへの変数値埋め込み
	'   返り値：Overrides不可、Shadows不可、Overload可
	'-----------------------------------------------------------------------
	Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
		' Exceptions are swallowed, so if the first copy fails, the second is not tried.
		Try
			MyBase.BeforeOpen(isRestore)

			Dim studyFolderPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
			Dim backupFolderPath As String = System.IO.Path.Combine(clsMos.GetHistoyFolderPath(), "backup")

			Dim resFolderPath As String = clsMosBase.GetResourcesFolderPath(1)
			Dim fileName As String = "店舗数修正.docx"
			Dim studyFilePath As String = System.IO.Path.Combine(studyFolderPath, fileName)
			Dim resFilePath As String = System.IO.Path.Combine(resFolderPath, fileName)
			If Not System.IO.File.Exists(studyFilePath) Then clsCommon.CopyFile(resFilePath, studyFilePath)

			Dim backupFileName As String = "VELROVIK Food Deliveryのご案内.docx"
			' backupFilePath is the study-folder target and restoreFilePath is the saved source.
			' Nothing is copied when no saved copy exists.
			Dim backupFilePath As String = System.IO.Path.Combine(studyFolderPath, backupFileName)
			Dim restoreFilePath As String = System.IO.Path.Combine(backupFolderPath, backupFileName)
			If System.IO.File.Exists(restoreFilePath) AndAlso Not System.IO.File.Exists(backupFilePath) Then clsCommon.CopyFile(restoreFilePath, backupFilePath)

		Catch ex As System.Exception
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
		' This call is outside the Try, so a failure here reaches the caller.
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
