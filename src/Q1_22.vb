' Scores a Word macro exercise by adding pass/fail checks to a clsResult and returning its
' IsRight. Mark first loads word\vbaData.xml from a folder chosen by review mode, adding a failed
' check if that read throws. It then reads the macro code of the active document, falling back to
' the Normal template, and compares it with the expected lines through _IsRightWith.
Imports log4net
Imports Microsoft.Office.Interop

Public Class Q1_22
	Inherits Q1_Pj8Base

	Private logger As ILog = LogManager.GetLogger("LQ122")

	Protected Overrides Function Mark() As Boolean
		Dim cli As New clsResult()
		Dim unzipFolderPath As String = ""

		logger.Info("QE01")

		Try
			Dim vbaCodeDoc As New Xml.XmlDocument
			Dim frmx = fomExam

			'採点対象ファイル
			If _IsReview = False Or fomExam.ReviewMode = fomExam.ReviewModes.Project Then
				unzipFolderPath = IO.Path.Combine(StudyCurrentFolderPath, "__mogi1-project8.docm")
			Else
				unzipFolderPath = IO.Path.Combine(StudyCurrentFolderPath, "__mogi1-22.docm")
			End If

			If (unzipFolderPath.Length <= 0) Then
				Return False
			End If

			vbaCodeDoc.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(unzipFolderPath, "word\vbaData.xml")))
		Catch ex As Exception
			cli.AddResult(False)
		End Try

		Try
			Dim doc As Word.Document = _Word.App.ActiveDocument

			'マクロコードがあるかどうかの確認
			If (doc.VBProject.VBComponents.Count > 0) Then
				Dim MacroCodeLines As List(Of String) = GetMacroCodeList(doc.VBProject.VBComponents)

				' With seven or fewer lines the document is treated as lacking the macros, and the
				' Normal template's code is scored instead.
				If (MacroCodeLines.Count <= 7) Then
					MacroCodeLines = GetMacroCodeList(_Word.App.NormalTemplate.VBProject.VBComponents)
				End If

				'マクロコードがあるかどうかの確認
				cli.AddResult(If(MacroCodeLines.Count > 7, True, False))

				Dim NewCode As String() = {
						"Sub フォント強調()",
						"    Selection.Font.Size = 14",
						"    Selection.Font.Italic = wdToggle",
						"    Selection.Font.Bold = wdToggle",
						"End Sub",
						"Sub 強調解除()",
						"    Selection.ClearFormatting",
						"End Sub"
				}

				Dim clies As New clsResult()
				clies.AddResult(_IsRightWith(MacroCodeLines.ToArray, NewCode))
				cli.AddResult(clies.IsRight)
				' Requires exactly the eight expected lines; the ordered match alone would still
				' pass with extra lines mixed in.
				cli.AddResult(MacroCodeLines.Count = NewCode.Length)

				cli.AddResult(Not _Word.IsMacroRecording)
				doc.UndoClear()
			End If

		Catch ex As Exception
			logger.Warn("QE03")
			cli.AddResult(False)
		End Try

		logger.Info("QE02")

		Return cli.IsRight
	End Function

	Private Function _IsRightWith(ByVal codeLines As String(), ByVal rightLines As String()) As Boolean
		Dim cli As New clsResult()

		Try
			Dim Idx As Integer = 0

			' Idx advances only when a line matches the next expected line, so other lines are
			' skipped; for example, code A, x, B checked against expected A, B ends with Idx 2 and
			' passes.
			For Each iCodeLine In codeLines
				If clsOfficeQuest.CompCode(iCodeLine, rightLines(Idx)) Then
					Idx += 1
					If Idx >= rightLines.Length Then Exit For
				End If
			Next

			cli.AddResult(If(Idx >= rightLines.Length, True, False))
		Catch ex As Exception
			cli.AddResult(False)
		End Try

		Return cli.IsRight
	End Function
End Class
