''' <summary>
''' Scores the formatting of the first shape's text. The six characters starting at the first ～ in
''' it must each be 11-point and bold, and each character adds two results. Any exception, such as a
''' document without shapes, logs QE03 and adds a failure.
''' </summary>
Public Class Q2_16
    Inherits Q2_Pj6Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ216") 'ロガー
    Private bRtn As Boolean = False
    Private strXmlPath As String = ""
    Private strXmlFolderPath As String = ""

    Protected Overrides Function Mark() As Boolean
        Dim clsResult As New clsResult() ' 第1引数に判定結果を入れる　

        logger.Info("QE01") '規定のログを出力。プロジェクト名（プロジェクトID) + テスト項目（試験カテゴリ + a）
        Try

            Dim objShapes As Word.Shapes = _Word.App.ActiveDocument.Shapes
            Dim intCnt As Integer = objShapes.Count
            Dim strDateText As String = objShapes.Item(1).TextFrame.TextRange.Text
            ' IndexOf is 0-based and Characters is 1-based, so the range starts on the ～ itself.
            ' For example, with ～ at index 4 the loop checks Characters(5) to Characters(10).
            For i = strDateText.IndexOf("～") + 1 To strDateText.IndexOf("～") + 6
                clsResult.AddResult(objShapes.Item(1).TextFrame.TextRange.Characters(i).Font.Size = 11)
                ' CInt(True) is -1 in Visual Basic, which is the value Word reports for bold text.
                clsResult.AddResult(objShapes.Item(1).TextFrame.TextRange.Characters(i).Font.Bold = CInt(True))
            Next
        Catch ex As Exception
            logger.Warn("QE03")
            clsResult.AddResult(False)
        End Try

        logger.Info("QE02")
        Return clsResult.IsRight
    End Function
End Class
