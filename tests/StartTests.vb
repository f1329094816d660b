Public Class StartTests
    <Fact>
    Public Sub StartsWithEmptySettingsAndShowsTheWelcomePanel()
        Dim emptyDir = Path.Combine(Path.GetTempPath(), "pt-empty-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(emptyDir)
        Dim keptDir As String = Nothing, keptIni As String = Nothing, keptLangs() As String = Nothing
        ' The settings folder, the ini found in it and the user's languages are the process's: the next tests get them back.
        UiThread.Run(Sub()
                         keptDir = applicationDir : keptIni = iniPathFile : keptLangs = {userSourceLang, userTargetLang}
                         applicationDir = emptyDir : iniPathFile = ""
                     End Sub)
        Try
            UiThread.StartProgram()
            UiThread.Run(Sub()
                             Assert.True(Main.Visible)
                             Assert.True(Main.catLabelTestSize.Visible)
                             Assert.Contains("Welcome to PlusTools", Main.catLabelTestSize.Text)
                         End Sub)
            UiThread.CloseProgram()
            ' A PlusTools.cfg the user wrote, its last line without a line break: the next start takes both languages whole.
            File.WriteAllText(Path.Combine(emptyDir, "PlusTools.cfg"), "Languages=en-US,fr-FR")
            UiThread.Run(Sub()
                             iniPathFile = "" : userSourceLang = "" : userTargetLang = ""
                         End Sub)
            UiThread.StartProgram()
            UiThread.Run(Sub()
                             Assert.Equal({"en-US", "fr-FR"}, {userSourceLang, userTargetLang})
                         End Sub)
        Finally
            UiThread.CloseProgram()
            UiThread.Run(Sub()
                             applicationDir = keptDir : iniPathFile = keptIni
                             userSourceLang = keptLangs(0) : userTargetLang = keptLangs(1)
                         End Sub)
        End Try
    End Sub
End Class
