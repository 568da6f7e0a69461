' The database list job on the SQL Server stand-in, and leaving the program.
Public Class DatabaseListTests

    ' Runs the default tool on the selected database; the settings it saves name that database.
    Private Shared Function RunOnSelected(ByVal Window As ProgramWindow, ByVal IndexPage As String) As String
        Window.Click(RunButton)
        Assert.True(Window.AnswerSaveDialog(Path.Combine(Window.Folder, IndexPage)))
        Assert.Contains("The grid files have been created!", Window.Message())
        ' Index 6 is the seventh line, the database, in the order SaveSettings writes: Windows,
        ' account tick, password tick, index page, tool, server, database, account, password.
        Return File.ReadAllLines(Window.SettingsFile)(6)
    End Function

    <Fact>
    Public Sub EnteringTheListShowsTheUserDatabasesSortedWithTheSavedOneSelected()
        Query("master", "DROP DATABASE IF EXISTS sqlfacts_list_c; CREATE DATABASE sqlfacts_list_c; " &
                        "DROP DATABASE IF EXISTS sqlfacts_list_a; CREATE DATABASE sqlfacts_list_a; " &
                        "DROP DATABASE IF EXISTS sqlfacts_list_b; CREATE DATABASE sqlfacts_list_b")
        ' The expected list is every database the server reports except master, sorted without
        ' regard to case; objExpected(0) is then the entry that Home should select.
        Dim objExpected As List(Of String) = Query("master", "SELECT name FROM sys.databases")
        objExpected.Remove("master")
        objExpected.Sort(StringComparer.CurrentCultureIgnoreCase)

        Using objWindow As New ProgramWindow()
            objWindow.SaveSettings(False, True, True, Path.Combine(objWindow.Folder, "Index.htm"), "SQLFacts", "sqlfacts_list_b", Account, Password)
            Assert.True(objWindow.Start())
            objWindow.EnterDatabaseList()
            ' The saved database sqlfacts_list_b is selected on entry, and Down is expected to
            ' move to sqlfacts_list_c, the next name after it in the sorted list.
            Assert.Equal("sqlfacts_list_b", RunOnSelected(objWindow, "Saved.htm"))
            objWindow.EnterDatabaseList()
            objWindow.Keys("Down")
            Assert.Equal("sqlfacts_list_c", RunOnSelected(objWindow, "Next.htm"))
            objWindow.EnterDatabaseList()
            objWindow.Keys("Home")
            Assert.Equal(objExpected(0), RunOnSelected(objWindow, "First.htm"))

            ' Leaving ends the program's session on the server.
            Assert.Single(Query("master", "SELECT application_name FROM pg_stat_activity"), "SQLFacts")
            objWindow.Click(ToolBox)
            objWindow.Keys("Escape")
            Assert.True(objWindow.WaitForExit(15))
            Dim intWait As Integer = 0
            ' The program's session may close a little after its process exits, so the check polls
            ' up to 20 times at 250 ms, about five seconds, before the last assertion.
            Do While Query("master", "SELECT application_name FROM pg_stat_activity").Contains("SQLFacts") AndAlso intWait < 20
                Threading.Thread.Sleep(250)
                intWait += 1
            Loop
            Assert.DoesNotContain("SQLFacts", Query("master", "SELECT application_name FROM pg_stat_activity"))
        End Using
    End Sub

    <Fact>
    Public Sub IncompleteDetailsWarnAndARefusedSignInListsNothing()
        Using objWindow As New ProgramWindow()
            Assert.True(objWindow.Start())
            ' The list's pixels are taken before any attempt, so that after the refused sign-in
            ' the list can be shown to be drawn exactly as before, with nothing added.
            Dim strBefore As String = objWindow.Picture(DatabaseList)
            objWindow.EnterDatabaseList()
            Assert.Contains("The required database connection information is incomplete.", objWindow.Message())

            objWindow.TypeInto(ServerBox, Server)
            ' The Windows tick is set at start-up, so ticking it here switches to an account
            ' sign-in and unlocks the account and password boxes.
            objWindow.Tick(WindowsTick)
            objWindow.TypeInto(AccountBox, Account)
            objWindow.TypeInto(PasswordBox, "wrong")
            objWindow.EnterDatabaseList()
            Dim strMessage As String = objWindow.Message()
            Assert.Contains("The server connection and database enumeration failed...", strMessage)
            Assert.Contains("password authentication failed", strMessage)
            objWindow.Click(ToolBox)
            Assert.Equal(strBefore, objWindow.Picture(DatabaseList))
            ' The failure is recorded in the error log beside the program.
            Assert.Contains("General / DBInitialization", File.ReadAllText(Path.Combine(objWindow.Folder, "Errors.log")))
        End Using
    End Sub

End Class
