' Drives a form that runs a SQL script file against a chosen server and database, then writes each
' result table as a CSV file and an HTML page, plus an HTML index page linking to them. Settings
' persist between runs in a line-per-value file beside the executable, and that file's ReadOnly
' attribute switches the form into unattended mode: loading the form starts the run, and the run
' closes the form. The database combo box fetches and lists databases whenever it gains focus, and
' leaving it copies the choice into the database text box that the run and the settings file read.
' A run loads the script, fills DBParameters, connects, fetches the results, writes the detail
' files into a subfolder named after the script, and writes the index page last. The file writers
' log an error and rethrow it, so the run handler reports it once.
Imports System.IO
Imports System.Net
Imports System.Text

Partial Friend Class MyWindow

    ''' <summary>
    ''' Path of the index HTML page. Load sets a default of StartupPath\&lt;product&gt;.sql,
    ''' LoadSettings replaces it with the fourth line of the settings file, and each successful run
    ''' stores the page just written so SaveSettings persists it.
    ''' </summary>
    Friend strPagePath As String
    ''' <summary>
    ''' Settings file StartupPath\&lt;product&gt;.dat; it must be set before LoadSettings or
    ''' SaveSettings runs.
    ''' </summary>
    Friend strSettingsPath As String
    ''' <summary>
    ''' Full text of the script read by the last run; besides being passed to GetDatabaseStructure,
    ''' it is scanned for "-- SQLFacts" marker lines that name each result table.
    ''' </summary>
    Friend strSQLCode As String
    ''' <summary>
    ''' Text from the Messages resource, used as the caption of every message box, as the default
    ''' script name in DefaultSettings, and compared with the script name to choose between the Fact
    ''' and Grid file prefixes.
    ''' </summary>
    Friend strMessages As String
    ''' <summary>
    ''' Seven slots, 0 to 6, of which only 1 to 6 are filled before each SaveParameters call:
    ''' server, database, user name, password, product name and startup path.
    ''' </summary>
    Friend DBParameters(6) As String

    ''' <summary>
    ''' "Y" when the settings file carries the ReadOnly attribute, which makes the run unattended:
    ''' no save dialog, and the form closes when done.
    ''' </summary>
    Friend strLocked As String
    ''' <summary>
    ''' "Y" when the settings file carries the Hidden attribute; DefaultSettings resets both flags
    ''' to "N".
    ''' </summary>
    Friend strHidden As String
    Friend objLocked As FileAttributes = FileAttributes.ReadOnly
    Friend objHidden As FileAttributes = FileAttributes.Hidden
    ''' <summary>
    ''' Attributes read from the settings file by the last LoadSettings, masked against objLocked
    ''' and objHidden.
    ''' </summary>
    Friend objAttributes As FileAttributes

    ''' <summary>
    ''' Order matters here: both paths must be set before LoadSettings, and the settings must be
    ''' loaded before the combo is seeded from txtDatabase or the locked check is made.
    ''' </summary>
    Private Sub MyWindow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strProduct As String = Application.ProductName
        Dim strPath As String = Application.StartupPath

        ' At start-up only slots 5 and 6 carry values; the connection slots stay empty until the
        ' combo or a run fills them.
        DBParameters(1) = String.Empty
        DBParameters(2) = String.Empty
        DBParameters(3) = String.Empty
        DBParameters(4) = String.Empty
        DBParameters(5) = strProduct
        DBParameters(6) = strPath

        SaveParameters(DBParameters, True)
        strSQLCode = String.Empty
        strMessages = My.Resources.Messages

        ' This default for strPagePath is overwritten by LoadSettings whenever a settings file is
        ' read.
        strPagePath = Path.Combine(strPath, strProduct & ".sql")
        strSettingsPath = Path.Combine(strPath, strProduct & ".dat")

        Try
            LoadSettings()
            InitializeControls()
            Dim strData As String = txtDatabase.Text
            ' Seed the combo with the saved database name so it shows before any server is
            ' queried; with none, a prompt line fills index 0.
            If Len(strData) > 0 Then
                cboDatabase.Items.Clear()
                cboDatabase.Items.Add(strData)
                cboDatabase.SelectedIndex = 0
            Else
                cboDatabase.Items.Clear()
                cboDatabase.Items.Add("Select a database from this list...")
                cboDatabase.SelectedIndex = 0
            End If

            ' A read-only settings file means unattended mode: the run starts straight away and
            ' ends by closing the form.
            If strLocked = "Y" Then btnWindow_Click(sender, New EventArgs())

        Catch ex As Exception
            RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "MyWindow / MyWindow_Load")
        End Try

    End Sub

    ''' <summary>
    ''' Releases the connection through the shared helper when the form closes, including after an
    ''' unattended run calls Close.
    ''' </summary>
    Private Sub MyWindow_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            MyDatabase.CleanTermination()
            InitializeControls()

        Catch ex As Exception
            RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "MyWindow / MyWindow_FormClosed")
        End Try
    End Sub

    Private Sub MyWindow_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' ----------------------------------------------------------------------------
        ' intercept any keystrokes
        ' ----------------------------------------------------------------------------
        If e.KeyCode = Keys.Enter Then
            ' Enter starts the same run as the button, and the key is suppressed so it is not also
            ' passed on.
            e.Handled = True
            e.SuppressKeyPress = True

            btnWindow_Click(sender, New EventArgs())
        End If

        ' Escape closes the form, which runs MyWindow_FormClosed.
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            e.SuppressKeyPress = True
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Pumps pending window messages so the form repaints before a long database step, then shows
    ''' the wait cursor.
    ''' </summary>
    Private Sub SupplyApplication()
        ' ----------------------------------------------------------------------------
        ' give the application a chance at processing
        ' ----------------------------------------------------------------------------
        Application.DoEvents()
        Cursor.Current = Cursors.WaitCursor
    End Sub

    ''' <summary>
    ''' Resets both mode flags, picks Windows security and the default script name, and clears the
    ''' connection fields, then writes them at once so a settings file exists afterwards. If
    ''' chkWindow changes state, its handler also runs and clears the credential boxes.
    ''' </summary>
    Private Sub DefaultSettings()
        ' ----------------------------------------------------------------------------
        ' establish the default parameters and save them
        ' ----------------------------------------------------------------------------
        strLocked = "N"
        strHidden = "N"

        chkWindow.Checked = True
        chkUserName.Checked = False
        chkPassword.Checked = False

        txtCodeFile.Text = strMessages
        txtDBServer.Text = String.Empty
        txtDatabase.Text = String.Empty
        txtUserName.Text = String.Empty
        txtPassword.Text = String.Empty

        SaveSettings()
    End Sub
    ''' <summary>
    ''' Reads the settings file line by line in the order SaveSettings writes it: three check box
    ''' states, page path, script name, server, database, user name and password. A missing file, or
    ''' one whose content fails to convert, is replaced through DefaultSettings.
    ''' </summary>
    Private Sub LoadSettings()
        ' ----------------------------------------------------------------------------
        ' grab the starting parameters from the application .ini file
        ' ----------------------------------------------------------------------------
        If Not File.Exists(strSettingsPath) Then
            DefaultSettings()

        Else
            objAttributes = File.GetAttributes(strSettingsPath)
            ' The mode flags come from the file's attributes, not its content; for example,
            ' attributes ReadOnly plus Archive masked with ReadOnly give ReadOnly, so strLocked
            ' becomes "Y".
            strLocked = IIf((objAttributes And objLocked) = objLocked, "Y", "N")
            strHidden = IIf((objAttributes And objHidden) = objHidden, "Y", "N")

            Dim MyStream As FileStream
            Dim MyReader As StreamReader

            MyStream = New FileStream(strSettingsPath, FileMode.Open, FileAccess.Read)
            MyReader = New StreamReader(MyStream)
            Try
                ' The check boxes are read before the text boxes because chkWindow's handler
                ' unticks the other two boxes and clears the user name and password; reading in
                ' this order keeps the saved values. A line that isn't a Boolean string such as
                ' "True" throws and goes to the Catch.
                chkWindow.Checked = MyReader.ReadLine
                chkUserName.Checked = MyReader.ReadLine
                chkPassword.Checked = MyReader.ReadLine

                ' Overrides the default page path computed in MyWindow_Load.
                strPagePath = MyReader.ReadLine
                txtCodeFile.Text = MyReader.ReadLine
                txtDBServer.Text = MyReader.ReadLine
                txtDatabase.Text = MyReader.ReadLine
                txtUserName.Text = MyReader.ReadLine
                txtPassword.Text = MyReader.ReadLine

                MyReader.Close()
                MyReader = Nothing
                MyStream.Close()
                MyStream = Nothing

            Catch ex As Exception
                RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "MyWindow / LoadSettings")
                ' The reader and stream are closed before DefaultSettings because SaveSettings
                ' recreates the same file.
                MyReader.Close()
                MyReader = Nothing
                MyStream.Close()
                MyStream = Nothing

                DefaultSettings()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Overwrites the settings file in the order LoadSettings reads it. The user name and password
    ''' lines are written empty unless their check boxes are ticked, so unticked credentials are not
    ''' kept between runs.
    ''' </summary>
    Private Sub SaveSettings()
        ' ----------------------------------------------------------------------------
        ' write the current parameters to the application .ini file
        ' ----------------------------------------------------------------------------
        Dim MyStream As FileStream
        Dim MyWriter As StreamWriter

        MyStream = New FileStream(strSettingsPath, FileMode.Create, FileAccess.Write)
        MyWriter = New StreamWriter(MyStream)
        Try
            ' CStr of a Boolean gives "True" or "False", which LoadSettings converts back.
            MyWriter.WriteLine(CStr(chkWindow.Checked))
            MyWriter.WriteLine(CStr(chkUserName.Checked))
            MyWriter.WriteLine(CStr(chkPassword.Checked))

            MyWriter.WriteLine(strPagePath)
            MyWriter.WriteLine(txtCodeFile.Text)
            MyWriter.WriteLine(txtDBServer.Text)
            MyWriter.WriteLine(txtDatabase.Text)
            MyWriter.WriteLine(IIf(chkUserName.Checked = False, String.Empty, txtUserName.Text))
            MyWriter.WriteLine(IIf(chkPassword.Checked = False, String.Empty, txtPassword.Text))

            MyWriter.Close()
            MyWriter = Nothing
            MyStream.Close()
            MyStream = Nothing

        Catch ex As Exception
            RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "MyWindow / SaveSettings")
            MyWriter.Close()
            MyWriter = Nothing
            MyStream.Close()
            MyStream = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Sets the form title from the product name and re-enables the run button; callers use it
    ''' after releasing the connection, and btnWindow_Click then disables the button for the rest of
    ''' the run.
    ''' </summary>
    Private Sub InitializeControls()
        ' ----------------------------------------------------------------------------
        ' reset the application and the user interface
        ' ----------------------------------------------------------------------------
        Me.Text = Application.ProductName & " by Evbetro"

        btnWindow.Enabled = True
    End Sub

    ''' <summary>
    ''' Used where an error ends an operation the user started: it logs the error, restores the
    ''' normal cursor the operation may have set, and shows an error box.
    ''' </summary>
    Private Sub HandleProblem(ByVal ErrorSource As String, ByVal ErrorMethod As String, ByVal ErrorMessage As String, ByVal ErrorLocation As String)
        ' ----------------------------------------------------------------------------
        ' record and report applicatoin error
        ' ----------------------------------------------------------------------------
        RecordMessage(ErrorSource, ErrorMethod, ErrorMessage, ErrorLocation)

        Cursor.Current = Cursors.Default
        MessageBox.Show("An error has occurred. Please send the Errors.log file to Evbetro." & Space(3), strMessages, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' Both branches clear and untick the credential fields, so any switch of security mode
    ''' discards typed credentials; only the enabled and tab-stop states differ. Windows security
    ''' disables the user name and password inputs, and the validation checks require a user name
    ''' only when chkWindow is off.
    ''' </summary>
    Private Sub chkWindow_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkWindow.CheckedChanged
        ' ----------------------------------------------------------------------------
        ' sync the user interface with the security mode
        ' ----------------------------------------------------------------------------
        If chkWindow.Checked = True Then
            txtUserName.Text = String.Empty
            txtPassword.Text = String.Empty
            chkUserName.Checked = False
            chkPassword.Checked = False
            txtUserName.Enabled = False
            txtPassword.Enabled = False
            txtUserName.TabStop = False
            txtPassword.TabStop = False
            chkUserName.Enabled = False
            chkPassword.Enabled = False

        Else
            txtUserName.Text = String.Empty
            txtPassword.Text = String.Empty
            chkUserName.Checked = False
            chkPassword.Checked = False
            txtUserName.Enabled = True
            txtPassword.Enabled = True
            txtUserName.TabStop = True
            txtPassword.TabStop = True
            chkUserName.Enabled = True
            chkPassword.Enabled = True

        End If
    End Sub
    ''' <summary>
    ''' Keeps the rule that the password is saved only together with the user name: unticking the
    ''' user name unticks the password.
    ''' </summary>
    Private Sub chkUserName_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUserName.CheckedChanged
        ' ----------------------------------------------------------------------------
        ' sync the user interface with the security mode
        ' ----------------------------------------------------------------------------
        If chkUserName.Checked = False Then chkPassword.Checked = False

    End Sub

    ''' <summary>
    ''' The converse rule: ticking the password ticks the user name. Each handler acts in one
    ''' direction only, so the two cannot keep triggering each other.
    ''' </summary>
    Private Sub chkPassword_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPassword.CheckedChanged
        ' ----------------------------------------------------------------------------
        ' sync the user interface with the security mode
        ' ----------------------------------------------------------------------------
        If chkPassword.Checked = True Then chkUserName.Checked = True

    End Sub
    ''' <summary>
    ''' Marks the Return character as handled so the text box does not process it.
    ''' </summary>
    Private Sub txtDBServer_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtDBServer.KeyPress
        ' ----------------------------------------------------------------------------
        ' specialized keypress handler
        ' ----------------------------------------------------------------------------
        If e.KeyChar = ChrW(Keys.Return) Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Same Return handling as the server box.
    ''' </summary>
    Private Sub txtUserName_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtUserName.KeyPress
        ' ----------------------------------------------------------------------------
        ' secialized keypress handler
        ' ----------------------------------------------------------------------------
        If e.KeyChar = ChrW(Keys.Return) Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Same Return handling as the server box.
    ''' </summary>
    Private Sub txtPassword_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress
        ' ----------------------------------------------------------------------------
        ' secialized keypress handler
        ' ----------------------------------------------------------------------------
        If e.KeyChar = ChrW(Keys.Return) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs when the combo gains focus. It validates the connection fields, connects with master as
    ''' the database, and fills the combo with the sorted names from objDBSolutions, keeping the
    ''' saved database selected when it is found.
    ''' </summary>
    Private Sub cboDatabase_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDatabase.Enter
        ' ----------------------------------------------------------------------------
        ' establish a connection and retrieve the associated database list
        ' ----------------------------------------------------------------------------
        Dim drwDBSolution As DataRowView
        Dim strSolution As String
        Dim strDatabase As String = txtDatabase.Text
        Dim intCount As Integer = 0

        ' A server is always required; a user name is required only when Windows security is off.
        If txtDBServer.Text = String.Empty Or
            (txtUserName.Text = String.Empty And chkWindow.Checked = False) Then
            Cursor.Current = Cursors.Default
            MessageBox.Show("The required database connection information is incomplete." & Space(3), strMessages, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Skip reconnecting when the security mode, credentials and server equal blnSecurity,
        ' strUserName, strPassword and strDBServer and a database list already exists, so entering
        ' the combo again does not query the server again.
        If chkWindow.Checked = blnSecurity And
            txtUserName.Text = strUserName And
            txtPassword.Text = strPassword And
            txtDBServer.Text = strDBServer And
            objDBSolutions Is Nothing = False Then Exit Sub

        Try
            MyDatabase.CleanTermination()
            InitializeControls()

            ' Slot 2 is master here because the list is fetched before a database is chosen; the
            ' run later fills it with the chosen database.
            DBParameters(1) = txtDBServer.Text
            DBParameters(2) = "master"
            DBParameters(3) = txtUserName.Text
            DBParameters(4) = txtPassword.Text
            DBParameters(5) = Application.ProductName
            DBParameters(6) = Application.StartupPath
            SaveParameters(DBParameters, chkWindow.Checked)

            Try
                MyDatabase.DBInitialization()
                ' A connection or listing failure is shown as a warning with the exception text
                ' and ends the handler, leaving the combo unchanged.
                objCommand.CommandTimeout = 100
                GetDBSolutions()

            Catch ex As Exception
                Cursor.Current = Cursors.Default
                MessageBox.Show("The server connection and database enumeration failed..." & ControlChars.CrLf & ControlChars.CrLf & ex.Message & Space(3), strMessages, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End Try

            ' Sorting the default view by ItemName orders the names that the loop adds.
            objDBSolutions.DefaultView.Sort = "ItemName"

            If objDBSolutions.DefaultView.Count > 0 Then
                cboDatabase.Items.Clear()
                For Each drwDBSolution In objDBSolutions.DefaultView
                    strSolution = drwDBSolution("ItemName")
                    ' Record the index the saved name will take before adding it. For sorted names
                    ' alpha, beta and gamma with saved name beta, Items.Count is 1 when beta is
                    ' reached, so beta is selected; with no match, intCount stays 0 and the first
                    ' name is selected.
                    If strSolution = strDatabase Then
                        intCount = cboDatabase.Items.Count
                    End If
                    cboDatabase.Items.Add(strSolution)
                Next
                cboDatabase.SelectedIndex = intCount

            Else
                ' An empty list gets a notice line so that index 0 stays valid.
                cboDatabase.Items.Clear()
                cboDatabase.Items.Add("There are no databases.")
                cboDatabase.SelectedIndex = 0

            End If

        Catch ex As Exception
            HandleProblem(ex.Source, ex.TargetSite.Name, ex.Message, "MyWindow / cboDatabase_Enter")
        End Try

    End Sub

    ''' <summary>
    ''' Copies the combo's text into txtDatabase, which the run and SaveSettings read.
    ''' </summary>
    Private Sub cboDatabase_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDatabase.Leave
        ' ----------------------------------------------------------------------------
        ' process for database selection changes
        ' ----------------------------------------------------------------------------
        txtDatabase.Text = cboDatabase.Text
    End Sub

    ''' <summary>
    ''' Runs the whole export. Focus first moves to the server box so the combo's Leave handler
    ''' copies its selection into txtDatabase before it is read. Each validation failure or cancel
    ''' exits early, and exits inside the outer Try still pass through Finally, which re-enables the
    ''' button and resets the cursor.
    ''' </summary>
    Private Sub btnWindow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWindow.Click
        ' ----------------------------------------------------------------------------
        ' process the specific window format and presentation
        ' ----------------------------------------------------------------------------
        Dim strTool As String
        Dim strPath As String = Application.StartupPath
        Dim strToolPath As String
        Dim strData As String = String.Empty

        Dim intFact As Integer = 0
        Dim intFrom As Integer = 0
        Dim intSearch As Integer = 0
        Dim intPosition As Integer = 0

        Dim strFact As String
        Dim strKey As String
        Dim tblFact As DataTable
        Dim aryRow As DataRow
        Dim tblList As DataTable

        Dim strLinkFile As String

        ' -------------------------------------------------------------------------------------------
        ' set the active field (to force the validation)
        ' -------------------------------------------------------------------------------------------
        Me.ActiveControl = txtDBServer

        ' -------------------------------------------------------------------------------------------
        ' retrieve code from data file
        ' -------------------------------------------------------------------------------------------
        strTool = txtCodeFile.Text
        ' The script path is StartupPath\<script name>.sql, so a script name X reads X.sql beside
        ' the executable.
        strToolPath = Path.Combine(strPath, strTool & ".sql")
        Try
            Dim MyStream As FileStream = New FileStream(strToolPath, FileMode.Open, FileAccess.Read)
            Dim MyReader As StreamReader = New StreamReader(MyStream)

            strSQLCode = MyReader.ReadToEnd()
            MyReader.Close()
            MyReader = Nothing
            MyStream.Close()
            MyStream = Nothing
        Catch ex As Exception
            Cursor.Current = Cursors.Default
            MessageBox.Show("The associated SQL script file was not successfully loaded." & Space(3), strMessages, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try

        ' A script that was read but contains no SELECT text gets the same warning as an
        ' unreadable file.
        If InStr(1, strSQLCode, "SELECT") = 0 Then
            Cursor.Current = Cursors.Default
            MessageBox.Show("The associated SQL script file was not successfully loaded." & Space(3), strMessages, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' -------------------------------------------------------------------------------------------
        ' security check
        ' -------------------------------------------------------------------------------------------
        If txtDBServer.Text = String.Empty Or
           txtDatabase.Text = String.Empty Or
           (txtUserName.Text = String.Empty And chkWindow.Checked = False) Then
            ' Reached when the server or database is empty, or the user name is missing under SQL
            ' security; unlike the combo's check, a database is required here.
            Cursor.Current = Cursors.Default
            MessageBox.Show("The required database connection information is incomplete." & Space(3), strMessages, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' -------------------------------------------------------------------------------------------
        ' make sure the list is in place
        ' -------------------------------------------------------------------------------------------
        If txtDBServer.Text <> strDBServer Then
            ' A server typed since the list was last fetched makes the combo's enumeration run
            ' again before the export.
            cboDatabase_Enter(Me, New System.EventArgs())
        End If

        Try
            Cursor.Current = Cursors.WaitCursor
            ' Release any earlier connection before reconnecting to the chosen database.
            MyDatabase.CleanTermination()
            InitializeControls()

            ' Disabled while the run is in progress; Finally re-enables it.
            btnWindow.Enabled = False

            DBParameters(1) = txtDBServer.Text
            DBParameters(2) = txtDatabase.Text
            DBParameters(3) = txtUserName.Text
            DBParameters(4) = txtPassword.Text
            DBParameters(5) = Application.ProductName
            DBParameters(6) = Application.StartupPath
            SaveParameters(DBParameters, chkWindow.Checked)

            ' ------------------------------------------------------------------------------
            ' get the structures ready
            ' ------------------------------------------------------------------------------
            If strLocked = "Y" Then
                ' Unattended mode writes to the saved page path without asking.
                strData = strPagePath

            Else
                ' Otherwise ask where to save the index page, starting in the folder of the last
                ' page and proposing the script name as the file name.
                dlgSaveFile.DefaultExt = "htm"
                dlgSaveFile.Filter = "Web Page (*.htm)|*.htm"
                dlgSaveFile.Title = "Save Tool Grids As HTML Pages"
                dlgSaveFile.InitialDirectory = Path.GetDirectoryName(strPagePath)
                dlgSaveFile.RestoreDirectory = True
                dlgSaveFile.FileName = strTool
                If dlgSaveFile.ShowDialog() = Windows.Forms.DialogResult.Cancel Then

                    ' ------------------------------------------------------------------------------
                    ' halt the process
                    ' ------------------------------------------------------------------------------
                    Exit Sub
                Else
                    strData = dlgSaveFile.FileName
                End If
            End If

            ' ------------------------------------------------------------------------------
            ' get the data structures ready
            ' ------------------------------------------------------------------------------
            Try
                ' An empty target, such as an empty saved page path in unattended mode, stops the
                ' run.
                If Len(strData) = 0 Then Exit Sub

                SupplyApplication()
                MyDatabase.DBInitialization()
                ' The run sets a timeout of 600, against 100 for the database list;
                ' GetDatabaseStructure gets the whole script, and the loop below reads its tables
                ' from objDataSet.
                objCommand.CommandTimeout = 600
                GetDatabaseStructure(strSQLCode)

            Catch ex As Exception
                Cursor.Current = Cursors.Default
                MessageBox.Show("The server connection and database examination failed..." & ControlChars.CrLf & ControlChars.CrLf & ex.Message & Space(3), strMessages, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End Try

            ' ------------------------------------------------------------------------------
            ' create the fact subdirectory
            ' ------------------------------------------------------------------------------
            My.Computer.FileSystem.CreateDirectory(Path.Combine(Path.GetDirectoryName(strData), strTool))

            ' -----------------------------------------------------------------------------
            ' write out the file data: assign the static things
            ' -----------------------------------------------------------------------------
            Dim strKeyColumn As String = IIf(strTool = strMessages, "Fact", "Grid")
            ' Detail files are named <prefix>_<key>. The prefix is Fact when the script name
            ' equals strMessages and Grid otherwise, giving names such as Grid_03.csv and
            ' Grid_03.htm in the subfolder named after the script, created beside the index page.
            Dim strRowsColumn As String = "Rows"
            Dim strNameColumn As String = "Name"
            strLinkFile = strKeyColumn & "_"

            ' ------------------------------------------------------------------------------------
            ' start at the beginning
            ' ------------------------------------------------------------------------------------
            intFact = objDataSet.Tables.Count
            ' One index row per result table, holding its key, its row count and a ready-made
            ' link; the Rows column is Int32, so SaveHTMLPage right-aligns it.
            tblList = New DataTable()
            tblList.Columns.Add(strKeyColumn, Type.GetType("System.String"))
            tblList.Columns.Add(strRowsColumn, Type.GetType("System.Int32"))
            tblList.Columns.Add(strNameColumn, Type.GetType("System.String"))

            ' -----------------------------------------------------------------------------
            ' walk thru the collection of datatables in the dataset
            ' loop by the object table number
            ' -----------------------------------------------------------------------------
            SupplyApplication()
            ' Tables are walked in dataset order; with no tables, the index page holds only its
            ' two header rows.
            For intFrom = 1 To intFact
                tblFact = objDataSet.Tables(intFrom - 1)

                ' -------------------------------------------------------------------------
                ' find out if this data grid is identified
                ' -------------------------------------------------------------------------
                intPosition = InStr(IIf(intSearch = 0, 1, intSearch + 18), strSQLCode, "-- SQLFacts")
                ' Each table takes the next "-- SQLFacts" marker in the script, searched from 18
                ' characters past the previous marker, or from the start for the first one.
                ' Without a marker, the key is the table number as two digits: for the third
                ' table, Mid of 103 from position 2 for 2 characters gives 03, and the name
                ' becomes <script> / Grid_03.
                If intPosition = 0 Then
                    strKey = Mid(intFrom + 100, 2, 2)
                    strFact = strTool & " / " & strLinkFile & strKey

                Else
                    ' A marker line supplies the key as the characters at offsets 15 and 16 from
                    ' the marker's start, and the display name as the text from offset 18 up to
                    ' the next CrLf. intSearch remembers the marker so the next table searches
                    ' beyond it.
                    strKey = Mid(strSQLCode, intPosition + 15, 2)
                    strFact = Mid(strSQLCode, intPosition + 18, InStr(intPosition + 18, strSQLCode, ControlChars.CrLf) - (intPosition + 18))
                    intSearch = intPosition
                End If
                aryRow = tblList.NewRow
                aryRow.Item(strKeyColumn) = strKey
                aryRow.Item(strRowsColumn) = tblFact.Rows.Count
                ' Both parts of the link are HTML-encoded here, and SaveHTMLPage is told to leave
                ' the Name column unencoded so the anchor survives. The relative href resolves
                ' because the index page sits in the folder that holds the script-named subfolder.
                aryRow.Item(strNameColumn) = "<a href='" & WebUtility.HtmlEncode(strTool & "/" & strLinkFile & strKey & ".htm") & "'>" & WebUtility.HtmlEncode(strFact) & "</a>"
                tblList.Rows.Add(aryRow)

                ' -------------------------------------------------------------------------
                ' get the related grid data written
                ' -------------------------------------------------------------------------
                SaveCSVExcel(tblFact, strFact, Path.Combine(Path.Combine(Path.GetDirectoryName(strData), strTool), strLinkFile & strKey & ".csv"))
                ' Each table gets a CSV file and an HTML file under the same key; a failure in
                ' either is logged and rethrown, which ends the run through the outer Catch.
                SaveHTMLPage(tblFact, strFact, Path.Combine(Path.Combine(Path.GetDirectoryName(strData), strTool), strLinkFile & strKey & ".htm"))
            Next

            ' -----------------------------------------------------------------------------
            ' get the general grid written
            ' -----------------------------------------------------------------------------
            strPagePath = strData
            ' The index page goes to the chosen path, titled with strDBServer and strDatabase,
            ' with the Name column passed as markup. strPagePath was set to this path just before,
            ' so SaveSettings below persists it.
            SaveHTMLPage(tblList, strDBServer & " - " & strDatabase, strData, strNameColumn)

            ' -----------------------------------------------------------------------------
            ' close the window or save the control file
            ' -----------------------------------------------------------------------------
            If strLocked = "Y" Then
                ' -----------------------------------------------------------------------------
                ' unattended execution mode (terminate the application)
                ' -----------------------------------------------------------------------------
                Close()

            Else
                ' -----------------------------------------------------------------------------
                ' display settings update
                ' -----------------------------------------------------------------------------
                SaveSettings()
                ' Only interactive runs reach this point, after saving the settings including the
                ' new page path; unattended runs close the form instead.
                MessageBox.Show("The grid files have been created!" & Space(3), strMessages, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            ' Errors from the file writers or from any other step of the run are reported with an
            ' error box through HandleProblem.
            HandleProblem(ex.Source, ex.TargetSite.Name, ex.Message, "MyWindow / btnWindow_Click")

        Finally
            btnWindow.Enabled = True
            Cursor.Current = Cursors.Default

        End Try
    End Sub

    ''' <summary>
    ''' Writes a header line of column names, then one line per row. Every value is wrapped in
    ''' double quotes, with any double quote in it doubled, and separated by commas, and DBNull
    ''' becomes an empty string. The whole text is built in memory and overwrites any existing
    ''' file. An empty WinPath writes nothing.
    ''' </summary>
    Private Sub SaveCSVExcel(ByRef MyTable As DataTable, ByVal FactName As String, ByVal WinPath As String)
        ' ----------------------------------------------------------------------------
        ' create aan excel file from this result set
        ' ----------------------------------------------------------------------------
        Dim intFrom As Integer
        ' intTotal is the last column index; a table with no columns gives -1, so the column loops
        ' never run and each line is just a CrLf.
        Dim intTotal As Integer = MyTable.Columns.Count - 1
        Dim strComma As String = String.Empty
        Dim strLine As String = String.Empty
        Dim strResults As String = String.Empty

        Try
            If Len(WinPath) > 0 Then
                ' Repaints the form before the string building starts.
                Me.Refresh()
                Cursor.Current = Cursors.WaitCursor
                strLine = String.Empty
                strComma = String.Empty
                For intFrom = 0 To intTotal
                    ' Column names are quoted the same way as values, so a name Size "cm" is
                    ' written as "Size ""cm""".
                    strLine = strLine & strComma & Chr(34) & MyTable.Columns(intFrom).ColumnName.Replace(Chr(34), Chr(34) & Chr(34)) & Chr(34)
                    strComma = ","
                Next
                strResults = strResults & strLine & ControlChars.CrLf

                For Each aryRow As DataRow In MyTable.Rows
                    strLine = String.Empty
                    strComma = String.Empty
                    For intFrom = 0 To intTotal
                        ' IIf evaluates both branches, then CStr turns the chosen value into text
                        ' before it is quoted.
                        strLine = strLine & strComma & Chr(34) & CStr(IIf(IsDBNull(aryRow(intFrom)), "", aryRow(intFrom))).Replace(Chr(34), Chr(34) & Chr(34)) & Chr(34)
                        strComma = ","
                    Next
                    strResults = strResults & strLine & ControlChars.CrLf
                Next

                ' ----------------------------------------------------------------------------
                ' write the Excel file
                ' ----------------------------------------------------------------------------
                Dim ReportStream As FileStream
                Dim ReportWriter As StreamWriter
                ReportStream = New FileStream(WinPath, FileMode.Create, FileAccess.Write)
                ReportWriter = New StreamWriter(ReportStream)
                ReportWriter.Write(strResults)
                ReportWriter.Close()
                ReportWriter = Nothing
                ReportStream.Close()
                ReportStream = Nothing

                Cursor.Current = Cursors.Default
            End If

        Catch ex As Exception
            RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "MyWindow / SaveCSVExcel")
            ' Rethrowing after logging lets btnWindow_Click stop the run and report the error.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Overload for the detail pages: with no markup column, every cell is HTML-encoded.
    ''' </summary>
    Private Sub SaveHTMLPage(ByRef MyTable As DataTable, ByVal FactName As String, ByVal WinPath As String)
        SaveHTMLPage(MyTable, FactName, WinPath, String.Empty)
    End Sub

    ''' <summary>
    ''' Builds a centred HTML table with a title row spanning all columns, a row of column names,
    ''' and one row per data row, then overwrites WinPath with it. Values are encoded unless their
    ''' column is MarkupColumn, and an empty WinPath writes nothing.
    ''' </summary>
    Private Sub SaveHTMLPage(ByRef MyTable As DataTable, ByVal FactName As String, ByVal WinPath As String, ByVal MarkupColumn As String)
        ' ----------------------------------------------------------------------------
        ' create a web page from this result set
        ' ----------------------------------------------------------------------------
        Dim intFrom As Integer
        Dim intTotal As Integer = MyTable.Columns.Count - 1
        Dim strResults As String = String.Empty
        Dim strDisplay As String = String.Empty
        Dim strDetail As String = String.Empty
        Dim objBuilder As New StringBuilder(String.Empty)

        ' -----------------------------------------------------------------------------
        ' assign the initial html elements of style
        ' -----------------------------------------------------------------------------
        Dim strTable As String = "style='font-family:Arial,Verdana,Tahoma; font-size:12px' cellpadding='2' cellspacing='0' border='2'"
        Dim strTitle As String = "style='padding-left:06px; padding-right:06px; padding-top:06px; padding-bottom:06px'"
        Dim strCell As String = "style='padding-left:06px; padding-right:06px; white-space:nowrap'"
        Dim strHead As String = "<style type='text/css'> th {padding-left:06px; padding-right:06px; white-space:nowrap} </style>"
        ' The td style block is embedded in the page, while header cells carry their padding
        ' inline through strCell and strTitle.
        Dim strBody As String = "<style type='text/css'> td {padding-left:06px; padding-right:06px; white-space:nowrap} </style>"

        Try
            If Len(WinPath) > 0 Then
                Me.Refresh()
                Cursor.Current = Cursors.WaitCursor

                ' -----------------------------------------------------------------------------
                ' show the headers
                ' -----------------------------------------------------------------------------
                strDetail = "<th " & strTitle & " colspan='" & MyTable.Columns.Count & "' align='center'>"
                ' The title row spans MyTable.Columns.Count columns, so three columns give
                ' colspan='3'; an empty title becomes &nbsp;.
                strDisplay = WebUtility.HtmlEncode(FactName)
                strDetail = strDetail & ControlChars.CrLf & CStr(IIf(Len(strDisplay) > 0, strDisplay, "&nbsp;")) & ControlChars.CrLf & "</th>" & ControlChars.CrLf
                objBuilder.Append("<tr style='background-color:#B8B8B8'>" & ControlChars.CrLf & strDetail & "</tr>" & ControlChars.CrLf)
                strDetail = String.Empty

                ' -----------------------------------------------------------------------------
                ' show the row titles
                ' -----------------------------------------------------------------------------
                For intFrom = 0 To intTotal
                    ' Column names are always encoded, even on the index page.
                    strDetail = strDetail & "<th " & strCell & ">"
                    strDisplay = WebUtility.HtmlEncode(MyTable.Columns(intFrom).ColumnName)
                    strDetail = strDetail & ControlChars.CrLf & CStr(IIf(Len(strDisplay) > 0, strDisplay, "&nbsp;")) & ControlChars.CrLf & "</th>" & ControlChars.CrLf
                Next
                objBuilder.Append("<tr style='background-color:#D0D0D0'>" & ControlChars.CrLf & strDetail & "</tr>" & ControlChars.CrLf)

                ' -----------------------------------------------------------------------------
                ' handle general object properties
                ' -----------------------------------------------------------------------------
                For Each aryRow As DataRow In MyTable.Rows
                    strDetail = String.Empty
                    For intFrom = 0 To intTotal
                        ' -----------------------------------------------------------------------------
                        ' handle object properties
                        ' -----------------------------------------------------------------------------
                        Select Case MyTable.Columns(intFrom).DataType.ToString
                            ' Byte, Int16, Int32, Int64 and Decimal columns are right-aligned, and
                            ' any other type, Double and String included, is left-aligned; the
                            ' match compares type names as strings, such as System.Int32.
                            Case Type.GetType("System.Byte").ToString : strDetail = strDetail & "<td align='right'>"
                            Case Type.GetType("System.Int16").ToString : strDetail = strDetail & "<td align='right'>"
                            Case Type.GetType("System.Int32").ToString : strDetail = strDetail & "<td align='right'>"
                            Case Type.GetType("System.Int64").ToString : strDetail = strDetail & "<td align='right'>"
                            Case Type.GetType("System.Decimal").ToString : strDetail = strDetail & "<td align='right'>"
                            Case Else : strDetail = strDetail & "<td align='left'>"
                        End Select

                        ' DBNull becomes an empty string, which later turns into &nbsp;. Assigning
                        ' the chosen Object to a String converts it to text.
                        strDisplay = IIf(IsDBNull(aryRow(intFrom)), "", aryRow(intFrom))
                        ' Only the MarkupColumn is copied raw; with an empty MarkupColumn, every
                        ' value is encoded.
                        If Len(MarkupColumn) = 0 OrElse MyTable.Columns(intFrom).ColumnName <> MarkupColumn Then
                            strDisplay = WebUtility.HtmlEncode(strDisplay)
                        End If
                        ' Empty values become &nbsp; so the cell is never empty.
                        strDetail = strDetail & ControlChars.CrLf & CStr(IIf(Len(strDisplay) > 0, strDisplay, "&nbsp;")) & ControlChars.CrLf & "</td>" & ControlChars.CrLf
                    Next
                    ' Rows are appended to the StringBuilder, and the whole page is wrapped around
                    ' its text afterwards.
                    objBuilder.Append("<tr style='background-color:#F8F8F8'>" & ControlChars.CrLf & strDetail & "</tr>" & ControlChars.CrLf)
                Next

                ' -----------------------------------------------------------------------------
                ' combine the table and row instruction/information
                ' -----------------------------------------------------------------------------
                strResults = "<html>" & ControlChars.CrLf & strBody &
                             ControlChars.CrLf & "<body>" & ControlChars.CrLf & "<table " & strTable & " align='center'>" & ControlChars.CrLf &
                             objBuilder.ToString & "</table>" & ControlChars.CrLf & "</body>" & ControlChars.CrLf & "</html>" & ControlChars.CrLf

                ' ----------------------------------------------------------------------------
                ' write the result set to file
                ' ----------------------------------------------------------------------------
                Dim ReportStream As FileStream
                Dim ReportWriter As StreamWriter
                ReportStream = New FileStream(WinPath, FileMode.Create, FileAccess.Write)
                ReportWriter = New StreamWriter(ReportStream)
                ReportWriter.Write(strResults)
                ReportWriter.Close()
                ReportWriter = Nothing
                ReportStream.Close()
                ReportStream = Nothing

                Cursor.Current = Cursors.Default
            End If

        Catch ex As Exception
            RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "MyWindow / SaveHTMLPage")
            ' Rethrown after logging, as in SaveCSVExcel, so the run stops at the first page that
            ' fails.
            Throw
        End Try
    End Sub

End Class
