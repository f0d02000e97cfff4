Imports log4net
Imports Microsoft.Office.Interop
Public Class Q1_23
	Inherits Q1_Pj8Base

	Private logger As ILog = LogManager.GetLogger("LQ123")

	Protected Overrides Function Mark() As Boolean
		Dim cli As New clsResult()

		logger.Info("QE01")

		Try
			Dim doc As Word.Document = _Word.App.ActiveDocument

			Dim pdcaEntryCount = 0
			Dim allFieldCount = 0

			' allFieldCount counts every field, not only index entries. The document must therefore hold
			' exactly two fields, one of which is this XE field at 11 pt.
			For Each iFld As Word.Field In doc.Fields
				'フィールド判定
				If (iFld.Type = Word.WdFieldType.wdFieldIndexEntry AndAlso iFld.Code.Text.Trim = "XE ""the PDCA Cycle""" AndAlso iFld.Code.Font.Size = 11) Then
					pdcaEntryCount += 1
				End If
				allFieldCount += 1
			Next

			cli.AddResult(If(pdcaEntryCount = 1, True, False))
			cli.AddResult(If(allFieldCount = 2, True, False))

			doc.UndoClear()
		Catch ex As Exception
			logger.Warn("QE03")
			cli.AddResult(False)
		End Try

		logger.Info("QE02")

		Return cli.IsRight
	End Function
End Class
