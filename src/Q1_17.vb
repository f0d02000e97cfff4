' Grades the document's index entries. Mark walks every field and counts XE fields whose trimmed
' code exactly matches one of five expected entries. An entry for 侵入者対策 marks the answer wrong. If
' there is exactly one index, it must not contain that term. All three conditions feed a single
' result.
Imports MOS365.MOSGlobal
Imports System.Windows.Forms
Imports Microsoft.Office.Interop

Public Class Q1_17
    Inherits Q1_Pj5Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ117")
    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        logger.Info("QE01")

        Try
            Dim wdApp = _Word.App
            Dim aDoc = wdApp.ActiveDocument
            Dim Number_index As Integer = 0
            Dim judge As Boolean = True
            Dim docStr = aDoc.Content.Text

            For Each field As Word.Field In aDoc.Fields
                If field.Type = Word.WdFieldType.wdFieldIndexEntry Then
                    ' Codes are compared exactly after trimming, so different spacing or switch
                    ' order does not match.
                    If field.Code.Text.Trim() = "XE ""侵入者対策"" \y ""しんにゅうしゃたいさく""" Then
                        judge = False
                    Else
                        If field.Code.Text.Trim() = "XE ""パスワード"" \y ""ぱすわーど""" OrElse
                            field.Code.Text.Trim() = "XE ""盗難防止"" \y ""とうなんぼうし""" OrElse
                            field.Code.Text.Trim() = "XE ""サージプロテクト"" \y ""さーじぷろてくと""" OrElse
                            field.Code.Text.Trim() = "XE ""無停電電源装置"" \y ""むていでんでんげんそうち""" OrElse
                            field.Code.Text.Trim() = "XE ""バックアップ"" \y ""ばっくあっぷ""" Then
                            ' Each matching field is counted, so duplicates add to the total; it
                            ' counts fields, not distinct terms.
                            Number_index = Number_index + 1
                        End If
                    End If
                End If
            Next

            Dim notes As Integer = 0
            ' The index text is searched only when exactly one index exists; with none or several,
            ' notes stays 0.
            If aDoc.Indexes.Count = 1 Then
                Dim r = aDoc.Indexes(1).Range
                If r.Find.Execute("侵入者対策") Then
                    notes = 1
                End If
            End If

            ' One combined result: no forbidden entry field, no forbidden term in the index, and
            ' exactly five matching entries.
            result.AddResult(judge AndAlso notes = 0 AndAlso Number_index = 5)

            aDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            result.AddResult(False)
        End Try
        logger.Info("QE02")
        Return result.IsRight
    End Function
End Class
