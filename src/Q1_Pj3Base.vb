''' <summary>
''' Prepares the files of a Word study project before it opens, and passes every other lifecycle
''' step to clsWordQuest with exceptions suppressed. BeforeOpen first runs the base step. Then,
''' depending on the review state and the question number, it swaps the user's Normal.dotm with a
''' saved copy, puts a workbook into the study folder if it is missing, and restores the saved files
''' of question 13 into the study and Result folders. Saved copies are read from the history backup
''' folder while the exam runs, and from the study folder once the exam has ended. AfterProject
''' closes Office before its base step.
''' </summary>
Public Class Q1_Pj3Base	'Study
	Inherits clsWordQuest

	Public Sub New()
	End Sub

	'-----------------------------------------------------------------------
	'   描　述：instruへの変数値埋め込み
	'   返り値：Overrides不可、Shadows不可、Overload可
	'-----------------------------------------------------------------------
	Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
		' Any exception below is swallowed, so a failure part way through leaves the later copies
		' undone without notice.
		Try
			MyBase.BeforeOpen(isRestore)

			Dim studyFolderPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
			Dim backupFolderPath As String = System.IO.Path.Combine(clsMos.GetHistoyFolderPath(), "backup")
			Dim resFolderPath As String = clsMosBase.GetResourcesFolderPath(1)
			Dim exam As fomExam = fomExam
			Dim backupExamFilesFolderPath As String = ""
			Dim backupExamFilesAnswerFolderPath As String = ""

			Dim resultStudyFolderPath As String = Io.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

			' The backup folder is created only while the exam runs, which is the only time its
			' subfolders below are chosen as sources.
			If Not exam.ExamEnd Then
				If Not System.IO.Directory.Exists(backupFolderPath) Then System.IO.Directory.CreateDirectory(backupFolderPath)
			End If

			'template
			If Not Me._IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse Me._ExamQuest.QuestNo = 10 Then
				' This block runs on every normal open, on any project review, and when the
				' reviewed question is number 10.
				Dim templateNormalFilePath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice) 'Application Data
				Dim qstResFolderPath As String = ""
				Dim qstAnsResFolderPath As String = ""

				If Not exam.ExamEnd Then
					'backup
					qstResFolderPath = System.IO.Path.Combine(backupFolderPath, "1-10")
					qstAnsResFolderPath = System.IO.Path.Combine(backupFolderPath, "1-10_Answer")
				Else
					'Studyフォルダ
					qstResFolderPath = System.IO.Path.Combine(studyFolderPath, "1-10")
					qstAnsResFolderPath = System.IO.Path.Combine(studyFolderPath, "1-10_Answer")
				End If

				' Both folders must exist before the user's template can be saved into the first
				' one below.
				If Not System.IO.Directory.Exists(qstResFolderPath) Then System.IO.Directory.CreateDirectory(qstResFolderPath)
				If Not System.IO.Directory.Exists(qstAnsResFolderPath) Then System.IO.Directory.CreateDirectory(qstAnsResFolderPath)

				'Application Data配下優先
				If System.IO.File.Exists(System.IO.Path.Combine(qstResFolderPath, "Normal.dotm")) Then
					' A saved Normal.dotm wins and overwrites the user's template. Without one,
					' the user's template is saved here so that a later open can put it back.
					clsCommon.CopyFile(System.IO.Path.Combine(qstResFolderPath, "Normal.dotm"), templateNormalFilePath)
				ElseIf System.IO.File.Exists(templateNormalFilePath) Then
					clsCommon.CopyFile(templateNormalFilePath, System.IO.Path.Combine(qstResFolderPath, "Normal.dotm"))
				End If

				'Application Data配下優先
				If System.IO.File.Exists(System.IO.Path.Combine(qstAnsResFolderPath, "Normal.dotm")) Then
					' This runs after the step above, so when both folders hold a copy, the
					' 1-10_Answer copy becomes the user's template. Nothing is saved into this
					' folder.
					clsCommon.CopyFile(System.IO.Path.Combine(qstAnsResFolderPath, "Normal.dotm"), templateNormalFilePath)
				End If
			End If

			' The same three cases as the template block, here for question 13.
			If Not Me._IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse Me._ExamQuest.QuestNo = 13 Then
				Dim fileName As String = "1年1組名簿.xlsx"
				Dim fileStudyPath As String = System.IO.Path.Combine(studyFolderPath, fileName)
				Dim fileProductionPath As String = System.IO.Path.Combine(resFolderPath, fileName)
				Dim fileExistsPath As String = System.IO.Path.Combine(studyFolderPath, fileName)
				Dim fileBackupPath As String = System.IO.Path.Combine(backupFolderPath, fileName)

				' In effect, a missing study copy of the workbook comes from the backup folder
				' when a copy is saved there, and from resources otherwise. An existing study copy
				' is left as it is.
				If System.IO.File.Exists(fileBackupPath) Then
					'backupとstudyが存在する場合(復帰機能)
					If System.IO.File.Exists(fileExistsPath) Then
						'studyなしは追加なし
						If Not System.IO.File.Exists(fileStudyPath) Then System.IO.File.Copy(fileProductionPath, fileStudyPath)
					Else
						If Not System.IO.File.Exists(fileStudyPath) Then System.IO.File.Copy(fileBackupPath, fileStudyPath)
					End If
				Else
					'以外は強制初期化
					If System.IO.File.Exists(fileExistsPath) Then
						'studyなしは追加なし
						If Not System.IO.File.Exists(fileStudyPath) Then System.IO.File.Copy(fileBackupPath, fileStudyPath)
					Else
						If Not System.IO.File.Exists(fileStudyPath) Then System.IO.File.Copy(fileProductionPath, fileStudyPath)
					End If
				End If

				' Question 13's saved files come from the backup folder during the exam and from
				' the study folder after it. Only an ended, non-review open also restores answer
				' files from Result\1-13_files.
				If Not exam.ExamEnd Then
					backupExamFilesFolderPath = Io.Path.Combine(backupFolderPath, "1-13_files")
				ElseIf Not Me._IsReview Then
					backupExamFilesFolderPath = Io.Path.Combine(studyFolderPath, "1-13_files")
					backupExamFilesAnswerFolderPath = Io.Path.Combine(resultStudyFolderPath, "1-13_files")
				Else
					backupExamFilesFolderPath = Io.Path.Combine(studyFolderPath, "1-13_files")
				End If

				If System.IO.Directory.Exists(backupExamFilesFolderPath) Then
					For Each targetFilePath As String In System.IO.Directory.GetFiles(backupExamFilesFolderPath)
						' Top-level files overwrite same-named files in the study folder.
						System.IO.File.Copy(targetFilePath, Io.Path.Combine(studyFolderPath, Io.Path.GetFileName(targetFilePath)), True)
					Next
					For Each targetChildFolderPath As String In System.IO.Directory.GetDirectories(backupExamFilesFolderPath)
						' Each subfolder is restored as a same-named subfolder of the study folder,
						' overwriting. An error is ignored, and the next subfolder is still tried.
						Try : My.Computer.FileSystem.CopyDirectory(targetChildFolderPath, Io.Path.Combine(studyFolderPath, Io.Path.GetFileName(targetChildFolderPath)), True) : Catch ex As System.Exception : End Try
					Next
				End If

				' The same restore, into the Result folder, again skipping any subfolder that
				' fails to copy.
				If System.IO.Directory.Exists(backupExamFilesAnswerFolderPath) Then
					For Each targetFilePath As String In System.IO.Directory.GetFiles(backupExamFilesAnswerFolderPath)
						System.IO.File.Copy(targetFilePath, Io.Path.Combine(resultStudyFolderPath, Io.Path.GetFileName(targetFilePath)), True)
					Next
					For Each targetChildFolderPath As String In System.IO.Directory.GetDirectories(backupExamFilesAnswerFolderPath)
						Try : My.Computer.FileSystem.CopyDirectory(targetChildFolderPath, Io.Path.Combine(resultStudyFolderPath, Io.Path.GetFileName(targetChildFolderPath)), True) : Catch ex As System.Exception : End Try
					Next
				End If
			End If

		Catch ex As System.Exception
			'error in this method...do nothing
		End Try
	End Sub

	'-----------------------------------------------------------------------
	'   描　述：Project実行前処理
	'   返り値：Overrides不可、Shadows不可、Overload可
	'-----------------------------------------------------------------------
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
		' Office is closed before the base step and outside the Try, so an exception here reaches
		' the caller and the base step is skipped.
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
