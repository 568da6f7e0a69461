' The tool run job on the SQL Server stand-in: from the window, unattended, and its checks.
Public Class ToolRunTests

    ''' <summary>
    ''' Rebuilds the test database each time, so every test sees the same two tables and one view.
    ''' Dropping it first stops a database left by an earlier run from making CREATE fail. Row 2 has
    ''' a name with embedded double quotes and a NULL price, so the view cheap holds only pen.
    ''' </summary>
    Private Shared Sub MakeShop()
        Query("master", "DROP DATABASE IF EXISTS sqlfacts_run; CREATE DATABASE sqlfacts_run")
        Query("sqlfacts_run", "CREATE TABLE item (id integer PRIMARY KEY, name varchar(20), price numeric(8,2)); " &
                              "INSERT INTO item VALUES (1, 'pen', 1.50), (2, 'ink ""blue""', NULL); " &
                              "CREATE TABLE buyer (id integer, name varchar(20)); " &
                              "CREATE VIEW cheap AS SELECT name FROM item WHERE price < 2")
    End Sub

    ''' <summary>
    ''' Builds one table cell with the value on its own line between CRLFs, so checks match whole
    ''' cells. For example, Cell("right", "3") gives "&lt;td align='right'&gt;", CRLF, "3", CRLF,
    ''' "&lt;/td&gt;".
    ''' </summary>
    Private Shared Function Cell(ByVal Align As String, ByVal Value As String) As String
        Return "<td align='" & Align & "'>" & ControlChars.CrLf & Value & ControlChars.CrLf & "</td>"
    End Function

    <Fact>
    Public Sub RunFromTheWindowWritesTheGridFilesAndTheIndexPage()
        MakeShop()
        Using objWindow As New ProgramWindow()
            ' The Password tick is saved off, so the password is typed into its box before the run
            ' and must not reach the settings file afterwards.
            objWindow.SaveSettings(False, True, False, Path.Combine(objWindow.Folder, "SQLFacts.sql"), "SQLFacts", "sqlfacts_run", Account, String.Empty)
            Assert.True(objWindow.Start())
            objWindow.TypeInto(PasswordBox, Password)
            objWindow.EnterDatabaseList()
            objWindow.Click(RunButton)
            Dim strIndex As String = Path.Combine(objWindow.Folder, "Shop.htm")
            ' The index page location comes from a save dialog. That chosen path replaces the
            ' script path line in the saved settings.
            Assert.True(objWindow.AnswerSaveDialog(strIndex))
            Assert.Contains("The grid files have been created!", objWindow.Message())

            Dim strGrids As String = Path.Combine(objWindow.Folder, "SQLFacts")
            ' Tables are listed by name under a quoted header row, one row per table.
            Assert.Equal({"""Schema"",""Table""", """public"",""buyer""", """public"",""item"""}, File.ReadAllLines(Path.Combine(strGrids, "Fact_01.csv")))
            ' price is the third column of item and allows NULL, so its row ends in YES.
            Assert.Contains("""public"",""item"",""3"",""price"",""numeric"",""YES""", File.ReadAllLines(Path.Combine(strGrids, "Fact_02.csv")))
            Assert.Equal({"""Schema"",""View""", """public"",""cheap"""}, File.ReadAllLines(Path.Combine(strGrids, "Fact_03.csv")))
            Dim strPage As String = File.ReadAllText(Path.Combine(strGrids, "Fact_02.htm"))
            Assert.Contains("Columns", strPage)
            ' Numbers are right-aligned and text is left-aligned.
            Assert.Contains(Cell("right", "3"), strPage)
            Assert.Contains(Cell("left", "price"), strPage)

            Dim strList As String = File.ReadAllText(strIndex)
            Assert.Contains(Server & " - sqlfacts_run", strList)
            ' The middle cell counts data rows without the header: 2 tables, 6 columns (3 in item,
            ' 2 in buyer, 1 in cheap) and 1 view.
            Assert.Contains(Cell("left", "01") & ControlChars.CrLf & Cell("right", "2") & ControlChars.CrLf & Cell("left", "<a href='SQLFacts/Fact_01.htm'>Tables</a>"), strList)
            Assert.Contains(Cell("left", "02") & ControlChars.CrLf & Cell("right", "6") & ControlChars.CrLf & Cell("left", "<a href='SQLFacts/Fact_02.htm'>Columns</a>"), strList)
            Assert.Contains(Cell("left", "03") & ControlChars.CrLf & Cell("right", "1") & ControlChars.CrLf & Cell("left", "<a href='SQLFacts/Fact_03.htm'>Views</a>"), strList)

            ' The settings are saved with the chosen path, and the account but not the password.
            Assert.Equal({"False", "True", "False", strIndex, "SQLFacts", Server, "sqlfacts_run", Account, ""}, File.ReadAllLines(objWindow.SettingsFile))
        End Using
    End Sub

    <Fact>
    Public Sub UnattendedRunWritesTheFilesLeavesTheSettingsAndEnds()
        MakeShop()
        Using objWindow As New ProgramWindow()
            Dim strIndex As String = Path.Combine(objWindow.Folder, "Unattended.htm")
            ' A tool whose first marker opens the file.
            File.WriteAllText(Path.Combine(objWindow.Folder, "Items.sql"), "-- SQLFacts No.07 Items" & ControlChars.CrLf & "SELECT id, name FROM item ORDER BY id;" & ControlChars.CrLf)
            objWindow.SaveSettings(False, True, True, strIndex, "Items", "sqlfacts_run", Account, Password)
            Dim strSaved As String = File.ReadAllText(objWindow.SettingsFile)
            ' Reading the file and setting it read-only lets the later checks show the unattended
            ' run neither rewrote the file nor cleared the flag.
            File.SetAttributes(objWindow.SettingsFile, FileAttributes.ReadOnly)

            ' Launch does no window interaction, so the run must finish and end on its own within
            ' 60 seconds.
            objWindow.Launch()
            Assert.True(objWindow.WaitForExit(60))
            ' The marker line sets the number 07 and the link title. The files go in a folder
            ' named after the tool, as Grid_07.
            Assert.Contains("<a href='Items/Grid_07.htm'>Items</a>", File.ReadAllText(strIndex))
            ' Embedded quotes are doubled in the CSV, so ink "blue" is written as "ink ""blue""",
            ' doubled again in this VB literal.
            Assert.Equal({"""id"",""name""", """1"",""pen""", """2"",""ink """"blue"""""""}, File.ReadAllLines(Path.Combine(objWindow.Folder, "Items", "Grid_07.csv")))
            Assert.Equal(strSaved, File.ReadAllText(objWindow.SettingsFile))
            Assert.True(File.GetAttributes(objWindow.SettingsFile).HasFlag(FileAttributes.ReadOnly))
        End Using
    End Sub

    <Fact>
    Public Sub AMissingOrEmptyScriptWritesNothingAndARejectedOneIsRecorded()
        MakeShop()
        Using objWindow As New ProgramWindow()
            File.WriteAllText(Path.Combine(objWindow.Folder, "Empty.sql"), "-- a tool with no query in it")
            File.WriteAllText(Path.Combine(objWindow.Folder, "Rejected.sql"), "SELECT name FROM no_such_table;")
            ' No Missing.sql exists in the folder, so the first run fails at loading.
            objWindow.SaveSettings(False, True, True, Path.Combine(objWindow.Folder, "SQLFacts.sql"), "Missing", "sqlfacts_run", Account, Password)
            Assert.True(objWindow.Start())

            objWindow.Click(RunButton)
            ' A missing script gives the load message without reaching the save dialog, and so
            ' does a script with no query.
            Assert.Contains("The associated SQL script file was not successfully loaded.", objWindow.Message())
            objWindow.TypeInto(ToolBox, "Empty")
            objWindow.Click(RunButton)
            Assert.Contains("The associated SQL script file was not successfully loaded.", objWindow.Message())

            objWindow.TypeInto(ToolBox, "Rejected")
            objWindow.Click(RunButton)
            ' A rejected query gets past loading to the save dialog. The server's error then
            ' appears in the message and in Errors.log.
            Assert.True(objWindow.AnswerSaveDialog(Path.Combine(objWindow.Folder, "Rejected.htm")))
            Dim strMessage As String = objWindow.Message()
            Assert.Contains("The server connection and database examination failed...", strMessage)
            Assert.Contains("relation ""no_such_table"" does not exist", strMessage)
            Assert.Contains("relation ""no_such_table"" does not exist", File.ReadAllText(Path.Combine(objWindow.Folder, "Errors.log")))

            ' After the failures, no grid folder or index page is left behind.
            Assert.Empty(Directory.GetDirectories(objWindow.Folder))
            Assert.Empty(Directory.GetFiles(objWindow.Folder, "*.htm"))
        End Using
    End Sub

End Class
