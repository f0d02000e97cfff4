Public Class StartTests
    <Fact>
    Public Sub StartWindowHasTheApplicationTitle()
        Using menu As New fomStartMenu
            Assert.Equal(clsMos.AppConstName, menu.Text)
        End Using
    End Sub
End Class
