' Defines the per-project Word question bases that stage files Word reads before a question opens:
' Normal.dotm templates, building-blocks templates, a theme colour file, a quick style template
' and a folder of project files. Each BeforeOpen chooses its source by fomExam.ExamEnd. Before the
' exam ends it reads the history backup folder; afterwards it reads the study folder on the
' desktop. Most sections run only outside review, in whole-project review, or when reviewing the
' matching question number. The other overrides just call clsWordQuest, with AfterProject closing
' Office first; an empty Catch around each base call drops its errors.
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Xml



''' <summary>
''' Stages the 1-19 project files before opening; its other overrides pass straight through to
''' clsWordQuest.
''' </summary>
Public Class Q1_Pj6Base
	Inherits clsWordQuest

	Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
		Try
			' ファイルをコピー
			MyBase.BeforeOpen(isRestore)

			'20200730
			Dim _StudyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
													   clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

			Dim _backupFolerPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

			Dim _ResultFolderResult As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
													   clsMos._StudyDocumentsFolderName, "Result")


			Dim fomExam As fomExam = MOS365.fomExam
			Dim _QuestPjFolder As String = ""
			Dim _ResultQuestPjFolder As String = ""

			' True outside review, in whole-project review, or when only question 19 is being
			' reviewed.
			If _IsReview = False OrElse MOS365.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 19 Then ' 20200813

				'ファイルコピー
				If fomExam.ExamEnd = False Then
					_QuestPjFolder = IO.Path.Combine(_backupFolerPath, "1-19_files")
				Else
					If _IsReview = False Then
						_QuestPjFolder = IO.Path.Combine(_StudyFolderPath, "1-19_files")
						_ResultQuestPjFolder = IO.Path.Combine(_ResultFolderResult, "1-19_files")
					Else
						_QuestPjFolder = IO.Path.Combine(_StudyFolderPath, "1-19_files")
					End If
				End If
				If IO.Directory.Exists(_QuestPjFolder) Then
					' Files land directly in the study folder, one level above 1-19_files,
					' overwriting same-named files through clsCommon.CopyFile.
					For Each fileName In Directory.GetFiles(_QuestPjFolder)
						clsCommon.CopyFile(fileName, IO.Path.Combine(_StudyFolderPath, Path.GetFileName(fileName)))
					Next
					For Each dirName In Directory.GetDirectories(_QuestPjFolder)
						Try
							' Each subfolder is restored as a same-named subfolder of the study
							' folder, overwriting. A failure in one subfolder is caught so the
							' remaining subfolders are still copied.
							My.Computer.FileSystem.CopyDirectory(dirName, IO.Path.Combine(_StudyFolderPath, IO.Path.GetFileName(dirName)), True)
						Catch ex As Exception

						End Try
					Next
				End If

				' Mirrors the block above for the Result folder, lifting each file and subfolder
				' of Result\1-19_files one level up into Result.
				If IO.Directory.Exists(_ResultQuestPjFolder) Then
					For Each fileName In Directory.GetFiles(_ResultQuestPjFolder)
						clsCommon.CopyFile(fileName, IO.Path.Combine(_ResultFolderResult, Path.GetFileName(fileName)))
					Next
					For Each dirName In Directory.GetDirectories(_ResultQuestPjFolder)
						Try
							My.Computer.FileSystem.CopyDirectory(dirName, IO.Path.Combine(_ResultFolderResult, IO.Path.GetFileName(dirName)), True)
						Catch ex As Exception

						End Try
					Next
				End If
			End If
		Catch ex As Exception

		End Try
	End Sub


	''' <summary>
	''' Taskチェック前処理
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub BeforeProject(isTask As Boolean)
		' Any exception from the base step is swallowed here, so the caller sees no failure.
		Try
			MyBase.BeforeProject(isTask)
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' ファイルを閉じる
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub BeforeClose()
		Try

			MyBase.BeforeClose()

		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Taskチェック後処理
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub AfterProject(isTask As Boolean)

		' Office is closed before the base post-task step, outside the Try.
		_App.CloseOffice(False)
		Try
			' Projectのあるフォルダにコピー
			MyBase.AfterProject(isTask)


		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' ファイルを閉じる
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub AfterClose()
		Try

			MyBase.AfterClose()

		Catch ex As Exception

		End Try
	End Sub

End Class

''' <summary>
''' Adds nothing of its own. Each override calls the clsWordQuest method inside a Try with an empty
''' Catch, so base failures never reach the caller.
''' </summary>
Public Class Q1_Pj5Base
	Inherits clsWordQuest

	Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
		Try
			' ファイルをコピー
			MyBase.BeforeOpen(isRestore)
		Catch ex As Exception

		End Try
	End Sub


	''' <summary>
	''' Taskチェック前処理
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub BeforeProject(isTask As Boolean)
		Try
			MyBase.BeforeProject(isTask)
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' ファイルを閉じる
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub BeforeClose()
		Try

			MyBase.BeforeClose()

		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Taskチェック後処理
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub AfterProject(isTask As Boolean)

		_App.CloseOffice(False)
		Try
			' Projectのあるフォルダにコピー
			MyBase.AfterProject(isTask)


		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' ファイルを閉じる
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub AfterClose()
		Try

			MyBase.AfterClose()

		Catch ex As Exception

		End Try
	End Sub

End Class

''' <summary>
''' Stages the 1-14 Normal.dotm and a quick style template. Unlike the other bases, its BeforeOpen
''' has no review or question-number condition, so it runs for every question opened through it.
''' </summary>
Public Class Q1_Pj4Base
	Inherits clsWordQuest

	Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
		Try
			' ファイルをコピー
			MyBase.BeforeOpen(isRestore)

			'20210308　USEROPTIONSのプログ指定は行わない
			'clsCommon.Progの開始がなぜか数分かかる。
			'この数分の間を上手く回避するためUSEROPTIONSはここで修正しない。他クラスにて。

			Dim _StudyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
													   clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
			Dim _backupFolerPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

			Dim fomExam As fomExam = MOS365.fomExam
			Dim _sourceTemplatesFile As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
			Dim _QuestPjFolder As String = ""
			Dim _ResultQuestPjFolder = ""

			' The answer folder always lies under backup, even after the end, while the question
			' folder switches between backup and the study folder.
			_ResultQuestPjFolder = IO.Path.Combine(_backupFolerPath, "1-14_Answer")

			If fomExam.ExamEnd = False Then
				_QuestPjFolder = IO.Path.Combine(_backupFolerPath, "1-14")
			Else
				_QuestPjFolder = IO.Path.Combine(_StudyFolderPath, "1-14")
			End If

			' The question folder is always created; the answer folder only before the end. After
			' the end, a missing answer folder simply fails the File.Exists check below.
			If IO.Directory.Exists(_QuestPjFolder) = False Then
				IO.Directory.CreateDirectory(_QuestPjFolder)
			End If


			If fomExam.ExamEnd = False AndAlso IO.Directory.Exists(_ResultQuestPjFolder) = False Then
				IO.Directory.CreateDirectory(_ResultQuestPjFolder)
			End If

			'Normal.dotmをコピー
			If IO.File.Exists(IO.Path.Combine(_QuestPjFolder, "Normal.dotm")) Then
				clsCommon.CopyFile(IO.Path.Combine(_QuestPjFolder, "Normal.dotm"), _sourceTemplatesFile)
			Else
				If IO.File.Exists(_sourceTemplatesFile) Then
					clsCommon.CopyFile(_sourceTemplatesFile, IO.Path.Combine(_QuestPjFolder, "Normal.dotm"))
				End If
			End If
			If IO.File.Exists(IO.Path.Combine(_ResultQuestPjFolder, "Normal.dotm")) Then
				clsCommon.CopyFile(IO.Path.Combine(_ResultQuestPjFolder, "Normal.dotm"), _sourceTemplatesFile)
			End If

			'クイックスタイルファイルを既定にコピー
			Dim _fileName = "会報スタイル.dotx"
			' The destination is the QuickStyles folder that clsMos.GetQuickStylesPath returns for
			' the current clsCommon.IsStoreOffice setting.
			Dim _sourcePath = IO.Path.Combine(clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice), _fileName)
			Dim _pathNormal As String = ""

			Dim _taskPath As String = ""

			' まずデスクトップにある元ファイルを削除する
			If (IO.File.Exists(IO.Path.Combine(_pathNormal, _fileName))) Then
				clsCommon.DeleteFile(IO.Path.Combine(_pathNormal, _fileName), 0)
			End If

			' The style template comes from backup before the end and from the study folder after
			' it. It is copied only when present there.
			If fomExam.ExamEnd = False Then
				_taskPath = IO.Path.Combine(_backupFolerPath, _fileName)
			Else
				_taskPath = IO.Path.Combine(_StudyFolderPath, _fileName)
			End If

			If IO.File.Exists(_taskPath) Then
				clsCommon.CopyFile(_taskPath, _sourcePath)
			End If

		Catch ex As Exception

		End Try
	End Sub


	''' <summary>
	''' Taskチェック前処理
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub BeforeProject(isTask As Boolean)
		Try
			MyBase.BeforeProject(isTask)
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' ファイルを閉じる
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub BeforeClose()
		Try

			MyBase.BeforeClose()

		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Taskチェック後処理
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub AfterProject(isTask As Boolean)

		_App.CloseOffice(False)
		Try
			' Projectのあるフォルダにコピー
			MyBase.AfterProject(isTask)


		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' ファイルを閉じる
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub AfterClose()
		Try

			MyBase.AfterClose()

		Catch ex As Exception

		End Try
	End Sub
End Class

''' <summary>
''' Stages files for three questions, each gated on its own number: the 1-06 Normal.dotm for 6, a
''' theme colour XML for 7, and the English building-blocks template for 9.
''' </summary>
Public Class Q1_Pj2Base
	Inherits clsWordQuest

	Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
		Try
			' ファイルをコピー
			MyBase.BeforeOpen(isRestore)


			Dim _StudyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
													   clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

			' The folder returned by GetResourcesFolderPath(1) supplies the fallback
			' building-blocks template for question 9.
			Dim _ResourcesFolderPath As String = clsMosBase.GetResourcesFolderPath(1)

			Dim _backupFolerPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

			Dim fomExam As fomExam = MOS365.fomExam
			'20200720
			'Normal.dotmをコピーする（1-6にだけ有効）
			If _IsReview = False OrElse MOS365.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 6 Then ' 20200813
				Dim _sourceTemplatesFile As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
				Dim _QuestPjFolder As String = ""
				Dim _ResultQuestPjFolder = ""

				' Unlike Q1_Pj4Base, both the question and answer folders move to the study folder
				' after the end, and both are created when missing.
				If fomExam.ExamEnd = False Then
					_QuestPjFolder = IO.Path.Combine(_backupFolerPath, "1-06")
					_ResultQuestPjFolder = IO.Path.Combine(_backupFolerPath, "1-06_Answer")
				Else
					_QuestPjFolder = IO.Path.Combine(_StudyFolderPath, "1-06")
					_ResultQuestPjFolder = IO.Path.Combine(_StudyFolderPath, "1-06_Answer")
				End If

				If IO.Directory.Exists(_QuestPjFolder) = False Then
					IO.Directory.CreateDirectory(_QuestPjFolder)
				End If

				If IO.Directory.Exists(_ResultQuestPjFolder) = False Then
					IO.Directory.CreateDirectory(_ResultQuestPjFolder)
				End If

				' Same precedence as in Q1_Pj4Base: the question copy is applied or seeded, then
				' any saved answer copy overwrites the Office template.
				If IO.File.Exists(IO.Path.Combine(_QuestPjFolder, "Normal.dotm")) Then
					clsCommon.CopyFile(IO.Path.Combine(_QuestPjFolder, "Normal.dotm"), _sourceTemplatesFile)
				Else
					If IO.File.Exists(_sourceTemplatesFile) Then
						clsCommon.CopyFile(_sourceTemplatesFile, IO.Path.Combine(_QuestPjFolder, "Normal.dotm"))
					End If
				End If

				If IO.File.Exists(IO.Path.Combine(_ResultQuestPjFolder, "Normal.dotm")) Then
					clsCommon.CopyFile(IO.Path.Combine(_ResultQuestPjFolder, "Normal.dotm"), _sourceTemplatesFile)
				End If
			End If

			If _IsReview = False OrElse MOS365.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 7 Then ' 20200813
				Dim _fileName = "英語学習配色.xml"
				' The colour file is written into the Office theme colours folder only when a
				' saved copy exists; otherwise nothing changes there.
				Dim _sourcePath = IO.Path.Combine(clsMos.GetDocumentThemesThemeColorsPath(clsCommon.IsStoreOffice), _fileName)
				Dim _pathNormal As String = ""

				If fomExam.ExamEnd = False Then
					_pathNormal = IO.Path.Combine(_backupFolerPath, _fileName)
				Else
					_pathNormal = IO.Path.Combine(_StudyFolderPath, _fileName)
				End If
				If IO.File.Exists(_pathNormal) Then
					clsCommon.CopyFile(_pathNormal, _sourcePath)
				End If
			End If


			'ファイルコピー
			If _IsReview = False OrElse MOS365.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 9 Then ' 20200813
				Dim _fileName = "Building Blocks English.dotx"
				Dim _sourcePath = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), _fileName)
				Dim _task_falderPath = IO.Path.Combine(_ResourcesFolderPath, _fileName)
				Dim _pathNormal As String = ""

				If fomExam.ExamEnd = False Then
					_pathNormal = IO.Path.Combine(_backupFolerPath, _fileName)
				Else
					_pathNormal = IO.Path.Combine(_StudyFolderPath, _fileName)
				End If
				' A saved template overwrites the Office one. With none saved, the resource copy
				' is installed only if Office has none, so an existing Office template is kept.
				' Each copy is followed by a two-second pause.
				If IO.File.Exists(_pathNormal) Then
					clsCommon.CopyFile(_pathNormal, _sourcePath)
					Threading.Thread.Sleep(2000)
				Else
					If IO.File.Exists(_sourcePath) = False Then
						clsCommon.CopyFile(_task_falderPath, _sourcePath)
						Threading.Thread.Sleep(2000)
					End If
				End If
			End If

		Catch ex As Exception

		End Try
	End Sub


	''' <summary>
	''' Taskチェック前処理
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub BeforeProject(isTask As Boolean)
		Try
			MyBase.BeforeProject(isTask)
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' ファイルを閉じる
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub BeforeClose()
		Try

			MyBase.BeforeClose()

		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Taskチェック後処理
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub AfterProject(isTask As Boolean)

		_App.CloseOffice(False)
		Try
			' Projectのあるフォルダにコピー
			MyBase.AfterProject(isTask)

		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' ファイルを閉じる
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub AfterClose()
		Try

			MyBase.AfterClose()

		Catch ex As Exception

		End Try
	End Sub

End Class


''' <summary>
''' Base for Q1_01. It stages the food building-blocks template for question 2 and the 1-03
''' Normal.dotm for question 3, the files Q1_01.AfterProject and Q1_01.AfterClose later move or
''' delete.
''' </summary>
Public Class Q1_Pj1Base
	Inherits clsWordQuest

	Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
		Try
			' ファイルをコピー
			MyBase.BeforeOpen(isRestore)

			Dim _StudyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
													   clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

			Dim _backupFolerPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

			Dim _ResourcesFolderPath As String = clsMosBase.GetResourcesFolderPath(1)

			' Built exactly like _backupFolerPath, so both name the same backup folder.
			Dim _backupFolerPath2 As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

			Dim fomExam As fomExam = MOS365.fomExam

			'ファイルコピー
			If _IsReview = False OrElse MOS365.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 2 Then ' 20200813
				Dim _fileName = "Building Blocks Food.dotx"
				Dim _sourcePath = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), _fileName)
				Dim _task_falderPath = IO.Path.Combine(_ResourcesFolderPath, _fileName)
				Dim _studyResultFolerPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result") '20200924　Result追加
				Dim _pathNormal As String = ""

				If fomExam.ExamEnd = False Then
					_pathNormal = IO.Path.Combine(_backupFolerPath2, _fileName)
				Else
					_pathNormal = IO.Path.Combine(_StudyFolderPath, _fileName)
				End If
				' Same order as question 9 in Q1_Pj2Base: a saved copy first, the resource copy
				' only when the Office folder lacks the template, and a two-second pause after
				' either copy.
				If IO.File.Exists(_pathNormal) Then
					clsCommon.CopyFile(_pathNormal, _sourcePath)
					Threading.Thread.Sleep(2000)
				Else
					If IO.File.Exists(_sourcePath) = False Then
						clsCommon.CopyFile(_task_falderPath, _sourcePath)
						Threading.Thread.Sleep(2000)
					End If
				End If
			End If

			'Normal.dotmをコピーする（1-3にだけ有効）
			If _IsReview = False OrElse MOS365.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 3 Then ' 20200813
				Dim _sourceTemplatesFile As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
				Dim _QuestPjFolder As String = ""
				Dim _ResultQuestPjFolder = ""

				' Before the end both folders sit under backup, where Q1_01.AfterProject saves the
				' answer template. After the end both sit in the study folder.
				If fomExam.ExamEnd = False Then
					_QuestPjFolder = IO.Path.Combine(_backupFolerPath2, "1-03")
					_ResultQuestPjFolder = IO.Path.Combine(_backupFolerPath2, "1-03_Answer")
				Else
					_QuestPjFolder = IO.Path.Combine(_StudyFolderPath, "1-03")
					_ResultQuestPjFolder = IO.Path.Combine(_StudyFolderPath, "1-03_Answer")
				End If

				' Both folders are created when missing, so the question folder can be seeded with
				' the current Office Normal.dotm below.
				If IO.Directory.Exists(_QuestPjFolder) = False Then
					IO.Directory.CreateDirectory(_QuestPjFolder)
				End If

				If IO.Directory.Exists(_ResultQuestPjFolder) = False Then
					IO.Directory.CreateDirectory(_ResultQuestPjFolder)
				End If


				' The question copy is applied, or seeded from Office if absent. Then any saved
				' answer copy overwrites the Office template, taking precedence.
				If IO.File.Exists(IO.Path.Combine(_QuestPjFolder, "Normal.dotm")) Then
					clsCommon.CopyFile(IO.Path.Combine(_QuestPjFolder, "Normal.dotm"), _sourceTemplatesFile)
				Else
					If IO.File.Exists(_sourceTemplatesFile) Then
						clsCommon.CopyFile(_sourceTemplatesFile, IO.Path.Combine(_QuestPjFolder, "Normal.dotm"))
					End If
				End If

				If IO.File.Exists(IO.Path.Combine(_ResultQuestPjFolder, "Normal.dotm")) Then
					clsCommon.CopyFile(IO.Path.Combine(_ResultQuestPjFolder, "Normal.dotm"), _sourceTemplatesFile)
				End If

			End If

		Catch ex As Exception

		End Try
	End Sub


	''' <summary>
	''' Taskチェック前処理
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub BeforeProject(isTask As Boolean)
		Try


			MyBase.BeforeProject(isTask)


		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' ファイルを閉じる
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub BeforeClose()
		Try

			MyBase.BeforeClose()

		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Taskチェック後処理
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub AfterProject(isTask As Boolean)

		' Q1_01 overrides this method, closes Office itself and then calls this one, so Office is
		' closed again here before the base step.
		_App.CloseOffice(False)
		Try
			' Projectのあるフォルダにコピー
			MyBase.AfterProject(isTask)

		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' ファイルを閉じる
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub AfterClose()
		' Q1_01.AfterClose calls this before its own building block and Normal.dotm cleanup.
		Try

			MyBase.AfterClose()

		Catch ex As Exception

		End Try
	End Sub

End Class
