Public Class ServiceTests
    Private ReadOnly Service As New InterfaseEvoSap

    <Fact>
    Public Sub HelloWorldAnswers()
        Assert.Equal("Hello World", Service.HelloWorld())
    End Sub
End Class
