Public Class StartTests
    <Fact>
    Public Sub StartsWithEmptySettingsAndShowsTheWelcomePanel()
        Dim emptyDir = Path.Combine(Path.GetTempPath(), "pt-empty-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(emptyDir)
        Dim keptDir As String = Nothing
        UiThread.Run(Sub()
                         keptDir = applicationDir
                         applicationDir = emptyDir
                     End Sub)
        Try
            UiThread.StartProgram()
            UiThread.Run(Sub()
                             Assert.True(Main.Visible)
                             Assert.True(Main.catLabelTestSize.Visible)
                             Assert.Contains("Welcome to PlusTools", Main.catLabelTestSize.Text)
                         End Sub)
        Finally
            UiThread.CloseProgram()
            UiThread.Run(Sub() applicationDir = keptDir)
        End Try
    End Sub
End Class
