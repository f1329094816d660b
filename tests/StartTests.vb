Public Class StartTests
    <Fact>
    Public Sub StartsWithEmptySettingsAndShowsTheWelcomePanel()
        UiThread.StartProgram()
        UiThread.Run(Sub()
                         Assert.True(Main.Visible)
                         Assert.Equal(0, nbrTabs)
                         Assert.True(Main.catLabelTestSize.Visible)
                         Assert.Contains("Welcome to PlusTools", Main.catLabelTestSize.Text)
                     End Sub)
    End Sub
End Class
