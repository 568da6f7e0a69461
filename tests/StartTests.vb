' The start job: the window, the default settings file, and the saved settings on later starts.
Public Class StartTests

    <Fact>
    Public Sub FirstStartWritesTheDefaultSettingsAndEscapeEndsTheProgram()
        Using objWindow As New ProgramWindow()
            Assert.True(objWindow.Start())
            Assert.Equal({"True", "False", "False", Path.Combine(objWindow.Folder, "SQLFacts.sql"), "SQLFacts", "", "", "", ""}, File.ReadAllLines(objWindow.SettingsFile))
            Assert.Equal("SQLFacts", objWindow.TextOf(ToolBox))
            Assert.True(objWindow.IsTicked(WindowsTick))

            objWindow.Keys("Escape")
            Assert.True(objWindow.WaitForExit(15))
        End Using
    End Sub

    <Fact>
    Public Sub LaterStartsShowTheSavedSettings()
        ' Account saved ticked and Password not, so the password line was saved blank.
        Using objWindow As New ProgramWindow()
            objWindow.SaveSettings(False, True, False, String.Empty, "MyTool", "shop", "reader", String.Empty)
            Assert.True(objWindow.Start())
            Assert.Equal("MyTool", objWindow.TextOf(ToolBox))
            Assert.Equal(Server, objWindow.TextOf(ServerBox))
            Assert.False(objWindow.IsTicked(WindowsTick))
            Assert.Equal("reader", objWindow.TextOf(AccountBox))
            Assert.True(objWindow.IsTicked(AccountTick))
            Assert.False(objWindow.IsTicked(PasswordTick))
            Assert.False(objWindow.HasText(PasswordBox))
        End Using
        ' Both saved ticked: the password comes back as well.
        Using objWindow As New ProgramWindow()
            objWindow.SaveSettings(False, True, True, String.Empty, "MyTool", "shop", "reader", "secret")
            Assert.True(objWindow.Start())
            Assert.True(objWindow.IsTicked(PasswordTick))
            Assert.True(objWindow.HasText(PasswordBox))
        End Using
    End Sub

End Class
