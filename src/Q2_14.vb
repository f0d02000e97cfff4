''' <summary>
''' Scores a Word document with two checks collected in one clsResult. First, the first paragraph
''' that CompStr matches to the expected notice sentence must be non-bold. It must also have colour
''' index 13 in both ColorIndex and ColorIndexBi, contain the partial phone prefix and count 68
''' bytes in Shift_JIS. Second, some text-box shape must contain the phone text. Any exception logs
''' QE03 and adds a failing result.
''' </summary>
Public Class Q2_14
    Inherits Q2_Pj5Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ214") 'ロガー

    Protected Overrides Function Mark() As Boolean
        Dim clsResult As New clsResult() ' 第1引数に判定結果を入れる　

        logger.Info("QE01") '規定のログを出力。プロジェクト名（プロジェクトID) + テスト項目（試験カテゴリ + a）
        Try
            Dim objDoc As Word.Document = _Word.App.ActiveDocument

            Dim objParagraphs As Word.Paragraphs = objDoc.Paragraphs
            Dim bp As Boolean = False
            ' Only the first matching paragraph is judged, because Exit For runs whether or not
            ' its formatting passes.
            For i = 1 To objParagraphs.Count
                If CompStr(objParagraphs.Item(i).Range().Text, "最新の空室状況はお電話（TEL：0551-XX-XXXX）でお問い合わせください。") Then
                    ' A paragraph range's text includes its trailing paragraph mark, so the
                    ' 68-byte Shift_JIS count includes that mark too.
                    If (objParagraphs.Item(i).Range().Font().Bold = 0) AndAlso (objParagraphs.Item(i).Range().Font().ColorIndex = 13) AndAlso (objParagraphs.Item(i).Range().Font().ColorIndexBi = 13) AndAlso (objParagraphs.Item(i).Range().Text.IndexOf("0551-XX-") <> -1) AndAlso (System.Text.Encoding.GetEncoding("shift_jis").GetByteCount(objParagraphs.Item(i).Range().Text) = 68) Then
                        bp = True
                    End If
                    Exit For
                End If
            Next
            clsResult.AddResult(bp)

            'ES01
            Dim bRtn = False
            If objDoc.Shapes.Count <> 0 Then
                For i = 1 To objDoc.Shapes.Count
                    ' Only text-box shapes are read and other shape types are passed over. The
                    ' loop stops at the first text box holding the phone text.
                    If objDoc.Shapes.Item(i).Type = Office.MsoShapeType.msoTextBox Then
                        If objDoc.Shapes.Item(i).TextFrame.TextRange.Text.Contains("TEL：0551-XX-XXXX") Then
                            bRtn = True
                            Exit For
                        End If
                    End If
                Next
            End If
            clsResult.AddResult(bRtn)
        Catch ex As Exception
            logger.Warn("QE03")
            clsResult.AddResult(False)
        End Try

        logger.Info("QE02")
        Return clsResult.IsRight
    End Function

End Class
