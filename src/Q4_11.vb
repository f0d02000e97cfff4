' Marks one check on the active Word document: exactly one index entry field with the code XE
' "フィットネス会員" \y "ふぃっとねすかいいん" must exist, and it must sit at zero-based position 13 among all
' fields.
Imports Microsoft.Office.Interop
Imports log4net
Public Class Q4_11
    Inherits Q4_Pj3Base

    Dim logger As ILog = LogManager.GetLogger("LQ411")


    Protected Overrides Function Mark() As Boolean

        Dim result As New clsResult
        logger.Info("QE01")
        Try
            Dim doc As Word.Document
            doc = _Word.App.ActiveDocument

            Dim count As Integer = 0
            Dim countpage As Integer = 0
            Dim placepage As Integer = 0
            For Each fld As Word.Field In doc.Fields
                If fld.Type = Word.WdFieldType.wdFieldIndexEntry Then
                    If fld.Code.Text.Trim = "XE ""フィットネス会員"" \y ""ふぃっとねすかいいん""" Then
                        count += 1
                        placepage = countpage
                    End If
                End If
                ' countpage advances for every field, not just index entries, so placepage becomes
                ' the match's index in doc.Fields; with several matches it holds the last one.
                countpage += 1
            Next
            result.AddResult(count = 1)
            result.AddResult(placepage = 13)
            doc.UndoClear()
        Catch ex As Exception
            ' Any exception adds a False result, so the check fails instead of throwing.
            logger.Warn("QE03")
            result.AddResult(False)
        End Try
        logger.Info("QE02")
        Return result.IsRight

    End Function
End Class
