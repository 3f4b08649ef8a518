Public Class WizardTests
    <Fact>
    Public Sub Smoke()
        Assert.True(True)
    End Sub
End Class
