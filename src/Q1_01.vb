' Handles one Word question on top of Q1_Pj1Base. Q1_Pj1Base.BeforeOpen installs a food
' building-blocks template and a 1-03 Normal.dotm; this class's AfterProject moves or removes
' those files, and its AfterClose deletes them again. Where each file goes depends on
' fomExam.ExamEnd: before the exam ends, copies are saved in the history backup folder. After it
' ends, they are deleted and Normal.dotm is restored from the study folder. Mark grades the active
' document by reading the header parts of its unpacked package. Work inside each Try stops
' silently at the first error.
Imports System.IO
Imports System.Xml
Imports log4net

Public Class Q1_01
	Inherits Q1_Pj1Base

	Private logger As ILog = LogManager.GetLogger("LQ101")


	Public Sub New()

	End Sub


	''' <summary>
	''' Runs the base post-task step first. A task run (isTask) ends there; only the project run
	''' moves the building block and Normal.dotm files below.
	''' </summary>
	Public Overrides Sub AfterProject(isTask As Boolean)

		_App.CloseOffice(False)
		Try

			MyBase.AfterProject(isTask)
			If isTask Then
				Exit Sub
			End If

			Dim fomExam As fomExam = MOS365.fomExam

			'answer_buildingブロックコピー
			Dim _study_SourceFolderName As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
														   clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
			Dim _backupFolerPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")


			Dim _ResultFolerPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
														   clsMos._StudyDocumentsFolderName, "Result")
			_App.CloseOffice(False)
			Dim _buildingBlockName As String = "Building Blocks Food.dotx"
			Dim _building4Sou As String = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), _buildingBlockName)
			Dim _building4Dst As String = IO.Path.Combine(_backupFolerPath, _buildingBlockName)

			' Before the end, the Office building block is copied to backup and then deleted, so
			' only the backup copy remains. After the end, it is deleted from both the Office
			' folder and the Result folder.
			If fomExam.ExamEnd = False Then
				'開始前の場合にはbuildingブロックをtaskへコピー
				If IO.File.Exists(_building4Sou) Then
					clsCommon.CopyFile(_building4Sou, _building4Dst)
					clsCommon.DeleteFile(_building4Sou, 0)
				End If
			Else
				'開始後の場合には現在ある0.buildingブロックを削除する
				If IO.File.Exists(_building4Sou) Then
					clsCommon.DeleteFile(_building4Sou, 0)
				End If
				Dim _building4Answer As String = IO.Path.Combine(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
														   clsMos._StudyDocumentsFolderName, "Result"), _buildingBlockName)
				If IO.File.Exists(_building4Answer) Then
					clsCommon.DeleteFile(_building4Answer, 0)
				End If
			End If

			'Normalコピー
			'まず答えのNormalをデスクトップにコピーする（ファイルが存在するときにコピーを行い、存在しないときには何もしないで、終える）
			'答えのNormalをtaskにコピーする（ファイルが存在するときにコピーを行い、存在しないときには何もしないで、終える）

			'開始後の場合にはデスクトップにあるNormalを1-3へコピーする
			'不要なフォルダを削除する（1-3とそこに含まれるNormal 問題フォルダ、1-3_Answerとそこに含まれるNormal　答えフォルダ）

			Dim _sourceTemplatesFile As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)               '20201013　Officeのバージョンによってデータ場所任せに変更
			Dim _resultQuestFolder As String = IO.Path.Combine(_ResultFolerPath, "1-03")
			Dim _resultAnswerFolder As String = IO.Path.Combine(_ResultFolerPath, "1-03_Answer")
			Dim _taskQuestFolder As String = IO.Path.Combine(_backupFolerPath, "1-03")
			Dim _taskAnswerFolder As String = IO.Path.Combine(_backupFolerPath, "1-03_Answer")


			' Before the end, the current Office Normal.dotm is saved as
			' backup\1-03_Answer\Normal.dotm, overwriting any earlier copy.
			If fomExam.ExamEnd = False AndAlso IO.File.Exists(_sourceTemplatesFile) Then
				IO.File.Copy(_sourceTemplatesFile, IO.Path.Combine(_taskAnswerFolder, "Normal.dotm"), True)
			End If

			'1-3をtaskにコピー、もしくはデスクトップから1-3へコピー
			Dim _quest03Templates As String = ""
			' The replacement comes from backup\1-03 before the end, and from the study folder's
			' 1-03 after it. If that file is missing, the Office Normal.dotm is left as it is.
			If fomExam.ExamEnd = False Then
				_quest03Templates = IO.Path.Combine(_taskQuestFolder, "Normal.dotm")
			Else
				_quest03Templates = IO.Path.Combine(_study_SourceFolderName, "1-03\Normal.dotm")
			End If
			If IO.File.Exists(_quest03Templates) Then
				IO.File.Copy(_quest03Templates, _sourceTemplatesFile, True)
			End If
			'5-1クリーンアップ　20200916
			If fomExam.ExamEnd = True Then

				' After the end, the 1-03 and 1-03_Answer folders in both backup and Result are
				' deleted with their contents.
				If IO.Directory.Exists(_taskQuestFolder) = True Then
					IO.Directory.Delete(_taskQuestFolder, True)
				End If
				If IO.Directory.Exists(_taskAnswerFolder) = True Then
					IO.Directory.Delete(_taskAnswerFolder, True)
				End If


				If IO.Directory.Exists(_resultQuestFolder) = True Then
					IO.Directory.Delete(_resultQuestFolder, True)
				End If

				If IO.Directory.Exists(_resultAnswerFolder) = True Then
					IO.Directory.Delete(_resultAnswerFolder, True)
				End If
			End If
		Catch ex As Exception

		End Try
	End Sub
	''' <summary>
	''' Each cleanup runs outside review, in whole-project review, or when its own question is
	''' reviewed. Question 2 removes the food building block from the Office folder and backup.
	''' Question 3 drops the saved answer Normal.dotm and restores the Office one from backup\1-03.
	''' </summary>
	Public Overrides Sub AfterClose()
		Dim _documentsFolderPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
														   clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

		Dim _ResourcesFolderPath As String = clsMosBase.GetResourcesFolderPath(1)
		Dim _backupFolerPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

		Try
			MyBase.AfterClose()
			_App.CloseOffice(False)
			'終了後のスクリプト

			'終了時にbuildingブロックコピー
			'20200910 演習中の場合は0.buildingブロックを削除する
			If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 2 Then
				Dim _buildingBlockName As String = "Building Blocks Food.dotx"
				Dim _build_StudyName = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), _buildingBlockName)
				Dim _buildAnswer As String = IO.Path.Combine(_backupFolerPath, _buildingBlockName)
				If IO.File.Exists(_build_StudyName) Then
					IO.File.Delete(_build_StudyName)
				End If
				If IO.File.Exists(_buildAnswer) Then
					IO.File.Delete(_buildAnswer)
				End If
			End If

			If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 3 Then
				Dim _sourceTemplatesFile As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)               '20201013　Officeのバージョンによってデータ場所任せに変更
				'終了時にNormalコピー
				'20200910 演習中の場合は1.1-3フォルダのTemplatesを上書きする
				Dim _taskQuestFolder As String = IO.Path.Combine(_backupFolerPath, "1-03")
				Dim _taskAnswerFolder As String = IO.Path.Combine(_backupFolerPath, "1-03_Answer")

				' With the answer copy gone, a later Q1_Pj1Base.BeforeOpen has no 1-03_Answer
				' template to lay over the restored Normal.dotm.
				If IO.File.Exists(IO.Path.Combine(_taskAnswerFolder, "Normal.dotm")) Then
					IO.File.Delete(IO.Path.Combine(_taskAnswerFolder, "Normal.dotm"))
				End If

				If IO.File.Exists(IO.Path.Combine(_taskQuestFolder, "Normal.dotm")) Then
					IO.File.Copy(IO.Path.Combine(_taskQuestFolder, "Normal.dotm"), _sourceTemplatesFile, True)
				End If

			End If
		Catch ex As Exception

		End Try
	End Sub
	''' <summary>
	''' Any exception, including a missing header part, adds a failed check instead of propagating.
	''' </summary>
	Protected Overrides Function Mark() As Boolean
		Dim result As New clsResult()   'チェック結果を保持するオブジェクト

		logger.Info("QE01") ' LO_OnStartMark
		Dim targetPath As String = ""   '操作対象の.docxファイル

		Try
			'ドキュメントの取得
			Dim doc = _Word.App.ActiveDocument

			'各種設定
			Dim nHeaderFooter As Integer = 0    'デフォルトのヘッダー、フッターの数
			Dim _xDoc As New XmlDocument
			Dim _xTable_name As XmlNameTable = _xDoc.NameTable
			Dim _xNSManager As New XmlNamespaceManager(_xTable_name)
			clsXml.AddNamespace(_xNSManager)

			'一時フォルダにファイル保存
			Dim defHdr_InstrText As Integer = 0
			Dim nHitCnt As Integer = 0

			' The document's package is expected unpacked as a folder named "__" plus the document
			' name, holding a word subfolder.
			targetPath = System.IO.Path.Combine(StudyCurrentFolderPath, "__" & doc.Name)

			'デフォルトのヘッダー、フッターの数を取得
			For Each filePath In Directory.GetFiles(targetPath & "\word", "*", SearchOption.TopDirectoryOnly)
				Dim fileName = filePath.Substring(filePath.LastIndexOf("\") + 1, filePath.Length - filePath.LastIndexOf("\") - 1)
				If fileName.StartsWith("header") AndAlso fileName.EndsWith(".xml") Then
					nHeaderFooter += 1
				End If
			Next

			' フィールドコード　"DATE".
			For nheader = 1 To nHeaderFooter
				' 対象のファイルの読み込み
				_xDoc.LoadXml(My.Computer.FileSystem.ReadAllText(System.IO.Path.Combine(targetPath, "word\header" & nheader & ".xml")))

				Dim DocPart As XmlElement = _xDoc.DocumentElement
				If DocPart.GetElementsByTagName("w:instrText").Count Then
					For i As Integer = 0 To DocPart.GetElementsByTagName("w:instrText").Count - 1
						' Trim affects only the ends of the text, so the inner double spaces and
						' the date picture must match exactly.
						If Trim(DocPart.GetElementsByTagName("w:instrText").Item(i).InnerText).Equals("DATE  \@ ""yyyy/MM/dd(aaa)""  \* MERGEFORMAT") Then
							defHdr_InstrText += 1
						End If
					Next

					' defHdr_InstrText is never reset between headers, so nHitCnt counts headers
					' that have instrText while the running total is one. Example: a match in
					' header1 plus a non-matching field in header2 gives total 1 but nHitCnt 2,
					' which fails.
					If defHdr_InstrText = 1 Then
						nHitCnt += 1
					End If
				End If
			Next

			'チェック
			result.AddResult(defHdr_InstrText = 1 AndAlso nHitCnt = 1)

			'アンドゥキャッシュをリセット
			doc.UndoClear()

		Catch ex As Exception
			logger.Warn("QE03") ' LO_OnExceptinMark
			result.AddResult(False)
		End Try

		logger.Info("QE02") ' LO_OnEndMark

		Return result.IsRight
	End Function

End Class
