' Prepares and scores a Word bibliography task: BeforeProject sets the citation style to APA once
' the base setup reports success, and Mark checks the first source's year, title, type and author
' surname.
Imports log4net
Imports Microsoft.Office.Interop
Public Class Q1_24
	Inherits Q1_Pj8Base

	Dim logger As ILog = LogManager.GetLogger("LQ124")

	Public Overrides Sub BeforeProject(isTask As Boolean)
		Try
			MyBase.BeforeProject(isTask)

			'事前処理に失敗したら何もしない＝採点対象にならない
			If isTask = False Then Exit Sub

			Dim doc As Word.Document = _Word.App.ActiveDocument
			Dim vStyle As String = doc.Bibliography.BibliographyStyle

			doc.Bibliography.BibliographyStyle = "APA"
		Catch ex As Exception

		End Try
	End Sub

	Protected Overrides Function Mark() As Boolean
		Dim cli As New clsResult()

		logger.Info("QE01")

		Try
			Dim doc As Word.Document = _Word.App.ActiveDocument
			' Word collections are indexed from 1; with no source this call throws and the catch
			' records a failed check.
			Dim Source = doc.Bibliography.Sources(1)

			cli.AddResult(If(Source.Field("Year") = "2024", True, False))
			cli.AddResult(If(Source.Field("Title") = "ビジネスとリスク", True, False))
			cli.AddResult(If(Source.Field("SourceType") = "Book", True, False))
			cli.AddResult(If(Source.Field("Author/b:Author/b:NameList/b:Person/b:Last") = "山本健", True, False))
		Catch ex As Exception
			logger.Warn("QE03")
			cli.AddResult(False)
		End Try

		logger.Info("QE02")

		Return cli.IsRight
	End Function
End Class
