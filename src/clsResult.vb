''' <summary>
''' 採点結果の集計：追加した結果がすべて正解のときだけ正解。1つも追加されていなければ不正解。
''' </summary>
Public Class clsResult
    Private _Results As New List(Of Boolean)

    Public Sub AddResult(result As Boolean)
        _Results.Add(result)
    End Sub

    Public ReadOnly Property IsRight As Boolean
        Get
            Return _Results.Count > 0 AndAlso Not _Results.Contains(False)
        End Get
    End Property
End Class
