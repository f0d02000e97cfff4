' 試験はデスクトップ・履歴フォルダ・レジストリ・試験画面を共有するので、テストは1つずつ実行する
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests
    <Fact>
    Public Sub StartWindowHasTheApplicationTitle()
        Using menu As New fomStartMenu
            Assert.Equal(clsMos.AppConstName, menu.Text)
        End Using
    End Sub
End Class
