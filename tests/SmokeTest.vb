Public Class SmokeTest
    <Fact>
    Public Sub Builds()
        Assert.Equal("a [x] b @", ESWeb.publicCls.rmFunc("a @ b @", "x"))
    End Sub
End Class
