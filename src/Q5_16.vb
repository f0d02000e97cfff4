' Grades whether a phone-number line appears in several places by scanning the active document's
' paragraphs. Mark adds three results: one for a matching paragraph anywhere, one at paragraph 26
' or later, and one at paragraph 41 or later.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Public Class Q5_16
    Inherits Q5_Pj6Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ516")

    Protected Overrides Function Mark() As Boolean
        'QE01 = {0}
        Dim ret As New clsResult()

        logger.Info("QE01")

        'main
        Try
            Dim docActive As Document = _Word.App.ActiveDocument
            Dim paras As Paragraphs = docActive.Paragraphs
            Dim count As Integer = paras.Count
            Dim flgAll As Integer = 0
            Dim flg As Integer = 0
            Dim f3 As Integer = 0

            For current As Integer = 1 To count
                ' The expected text joins the label and the number with a non-breaking space
                ' (U+00A0) and ends with the paragraph mark that Range.Text includes.
                If CompStr(paras(current).Range.Text, "電話番号" & ChrW(&HA0) & "03-XXXX-XXXX" & vbCr) Then
                    flgAll += 1
                    Exit For
                End If
            Next

            If flgAll = 0 Then
                ret.AddResult(False)
            Else
                ret.AddResult(True)
            End If

            ' The paragraph indices are fixed, so a document with fewer than 26 paragraphs skips
            ' this loop and records false; with 30 paragraphs, only paragraphs 26 to 30 are
            ' searched.
            For current As Integer = 26 To count
                If CompStr(paras(current).Range.Text, "電話番号" & ChrW(&HA0) & "03-XXXX-XXXX" & vbCr) Then
                    flg = 1
                    Exit For
                End If
            Next
            If flg = 0 Then
                ret.AddResult(False)
            Else
                ret.AddResult(True)

            End If
            ' The same search starts from paragraph 41; with 40 or fewer paragraphs, this result
            ' is false.
            For current As Integer = 41 To count
                If CompStr(paras(current).Range.Text, "電話番号" & ChrW(&HA0) & "03-XXXX-XXXX" & vbCr) Then
                    f3 = 1
                    Exit For
                End If
            Next
            If f3 = 0 Then
                ret.AddResult(False)
            Else
                ret.AddResult(True)
            End If

        Catch ex As Exception
            logger.Warn("QE03")
            ' An error adds one false alongside any results already recorded.
            ret.AddResult(False)
        End Try

        'QE02 = {0}
        logger.Info("QE02")
        Return ret.IsRight
    End Function
End Class
