Public Class StartTests
    <Fact>
    Public Sub StartsWithEmptySettingsAndShowsTheWelcomePanel()
        Dim emptyDir = Path.Combine(Path.GetTempPath(), "pt-empty-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(emptyDir)
        Dim keptDir As String = Nothing, keptIni As String = Nothing
        ' The settings folder and the ini found in it are the process's: the next tests get both back.
        UiThread.Run(Sub()
                         keptDir = applicationDir : keptIni = iniPathFile
                         applicationDir = emptyDir : iniPathFile = ""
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
            UiThread.Run(Sub()
                             applicationDir = keptDir : iniPathFile = keptIni
                         End Sub)
        End Try
    End Sub
End Class
