Public Class ServiceTests

    <Fact>
    Public Sub GetWSVersionAnswersTheAssemblyVersion()
        Dim service As New NewWebService.Service1
        Assert.Equal("1.0.0.0", service.GetWSVersion())
    End Sub

End Class
