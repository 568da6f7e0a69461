Imports System.Data.SqlClient

Module General

#Region " System-Wide Variables "

  ' These variables are used to save the system's general settings.
  ' These settings are read each time the application is initialized.
  ' They represent the values to be used when making and managing
  ' all connections to the database.

  ' They store the necessary details and are used when executing SQL
  ' commands. In most cases, they are not set or changed except at
  ' the point that the application is initialized.

  ' --------------------------------------------------------- Communication
  Friend blnSecurity As Boolean             ' Database Security Method
  Friend strDBServer As String              ' Database Server
  Friend strDatabase As String              ' Database Name
  Friend strUserName As String              ' Database Account
  Friend strPassword As String              ' Account Password
  Friend strWinPath As String
  Friend strProgram As String


#End Region

#Region " Database Objects "

  ' These database objects are used during most database transactions.
  ' They are global in scope so that the application creates a single
  ' database connection at all times (based on the string supplied by
  ' the user on the settings). This helps to reduce the time needed 
  ' to commit transactions, as connections are resued. This also 
  ' makes it easy to clean the database upon application termination:

  ' --------------------------------------------------------- Communication
  Friend strAccount As String
  Friend strConnect As String               ' Connection String
  Friend objConnect As SqlConnection        ' Database Connection
  Friend objAdapter As SqlDataAdapter       ' Database Adapter
  Friend objCommand As SqlCommand           ' SQL Command

#End Region

#Region " Standard Procedures & Subs "

  ' --------------------------------------------------------------------------------------------- SaveParameters
  Friend Sub SaveParameters(ByRef DBParameters() As String, ByVal DBSecurity As Boolean)

    ' This procedure saves the database parameters that have been supplied by the user.
    ' These parameters are saved as variables that are used to generate the connection
    ' string used by the system throughout the application's runtime. Note this procedure 
    ' is executed only once (at load time)...

    ' --------------------------------------------------------- Save Database Parameters
    strDBServer = DBParameters(1)
    ' Index 0 is never read. The array must hold at least seven elements (0 to 6), or an
    ' IndexOutOfRangeException is raised after strDBServer has already been set.
    strDatabase = DBParameters(2)
    strUserName = DBParameters(3)
    strPassword = DBParameters(4)
    strProgram = DBParameters(5)
    ' RecordMessage builds the log path from strWinPath, so this must be set before any error can
    ' be written to Errors.log.
    strWinPath = DBParameters(6)

    ' --------------------------------------------------------- Save Database Security
    blnSecurity = DBSecurity

  End Sub

  ' --------------------------------------------------------------------------------------------- DBInitialization
  Friend Sub DBInitialization()

    ' This procedure essentially creates and opens a new connection (if needed)
    ' in order to create a dedicated conversation between the database and system.
    ' This connection is used both to store temporary data (in case the system adapters
    ' are used) and to execute commands. It remains open for the duration of the 
    ' application, thus saving the time taken to establish and relinquish connections...

    ' -------------------------------------------------------------- Create Account
    If blnSecurity Then
      strAccount = ";Integrated Security=SSPI"
    Else
      ' strAccount starts with a semicolon because it is appended straight after the Initial
      ' Catalog value. The builder quotes a name or password that holds a semicolon or a quote.
      strAccount = ";" & New SqlConnectionStringBuilder With {.UserID = strUserName, .Password = strPassword}.ConnectionString
    End If

    ' --------------------------------------------------------- Initialization
    Try

      ' -------------------------------------------------------------- Initialize Connection
      strConnect = "Application Name=" & strProgram & _
                   ";Data Source=" & strDBServer & _
                   ";Initial Catalog=" & strDatabase & _
                   strAccount & _
                   ";Pooling=False;"
      ' With Pooling=False, Close ends the physical session rather than returning it to a pool.
      ' For Windows login the string reads "Application Name=P;Data Source=S;Initial
      ' Catalog=D;Integrated Security=SSPI;Pooling=False;".
      objConnect = New SqlConnection(strConnect)

      ' -------------------------------------------------------------- Create Command Object
      objCommand = New SqlCommand
      objAdapter = New SqlDataAdapter
      ' The adapter shares objCommand, so whatever CommandText was set last is what Fill runs. The
      ' whole application has one command on one connection, so calls must not overlap.
      objAdapter.SelectCommand = objCommand

      ' -------------------------------------------------------------- Open Connection
      objConnect.Open()

      ' -------------------------------------------------------------- Setup Command
      objCommand.Connection = objConnect
      objCommand.CommandTimeout = 90              ' Allow the database up to 90 seconds to process a transaction
      objCommand.CommandType = CommandType.Text

    Catch ex As Exception
      ' The error is logged here and then rethrown with its original stack trace, so the caller
      ' still sees the failure.
      RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "General / DBInitialization")
      Throw
    End Try

  End Sub

  ' --------------------------------------------------------------------------------------------- CleanTermination
  Friend Sub CleanTermination()

    ' This procedure essentially terminates all connections (and related objects)
    ' associated with the application. It is invoked upon exit of the application.
    ' This procedure is the only Sub that can Throw an error, since it's not
    ' intended that it should be called anywhere else in the application...

    ' ------------------------------------------------------------------- Cleanup
    Try

      ' --------------------------------------------------------- Empty Transactions
      If objCommand IsNot Nothing Then
        objCommand.CommandType = CommandType.Text
        ' Any transaction still open on this session is rolled back before the connection closes,
        ' so no work is committed by the close and no locks are left held. With no open
        ' transaction the loop body never runs.
        objCommand.CommandText = "WHILE @@TRANCOUNT > 0 ROLLBACK TRANSACTION"
        objCommand.ExecuteNonQuery()
      End If

    Catch ex As Exception
      ' This catch does not rethrow, so a failed rollback (for example on a connection that is no
      ' longer open) still lets the close step below run.
      RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "General / CleanTermination")
    End Try

    ' ------------------------------------------------------------------- Destroy Objects
    Try
      If objConnect IsNot Nothing AndAlso _
         objConnect.State = ConnectionState.Open Then
        objConnect.Close()
      End If
      ' Clearing the references lets a later DBInitialization build fresh objects. A second call
      ' here does nothing, because of the IsNot Nothing checks.
      objAdapter = Nothing
      objCommand = Nothing
      objConnect = Nothing
    Catch ex As Exception
      RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "General / CleanTermination")
      ' Unlike the rollback step, a failure while closing is rethrown to the caller.
      Throw
    End Try

  End Sub

  ' --------------------------------------------------------------------------------------------- GetDataSetFromSQLCode
  Friend Sub GetDataSetFromSQLCode(ByVal SQLCode As String, ByRef DutySet As DataSet)

    ' This class uses the command (SQL statement) to create a temporary
    ' command object, which is used fill the data. the data is stored into
    ' the DataSet (that is passed to this procedure by the sender)...

    Try
      ' Clear empties the rows of every table but keeps the tables. Fill then maps the result sets
      ' to tables named Table, Table1 and so on, creating any that do not exist.
      DutySet.Clear()
      objCommand.CommandType = CommandType.Text
      objCommand.CommandText = SQLCode
      objAdapter.Fill(DutySet)
    Catch ex As Exception
      RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "General / GetDataSetFromSQLCode")
      Throw
    End Try

  End Sub

  ' --------------------------------------------------------------------------------------------- GetDataTableFromSQLCode
  Friend Sub GetDataTableFromSQLCode(ByVal SQLCode As String, ByRef DutyTable As DataTable)

    ' This class uses the command (SQL statement) to create a temporary
    ' command object, which is used fill the data. the data is stored into
    ' the DataTable (that is passed to this procedure by the sender)...

    Try
      ' Without this Clear, Fill would add the new rows to those already in the caller's table.
      DutyTable.Clear()
      objCommand.CommandType = CommandType.Text
      objCommand.CommandText = SQLCode
      objAdapter.Fill(DutyTable)
    Catch ex As Exception
      RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "General / GetDataTableFromSQLCode")
      Throw
    End Try

  End Sub

  ' --------------------------------------------------------------------------------------------- FormatDate
  Friend Function FormatDate(ByVal MyDateTime As Date) As String

    ' This procedure formats a supplied .NET DateTime object to a string
    ' using the date format (YYYY/MM/DD)...

    Return Format(MyDateTime, "yyyy/MM/dd")

  End Function

  ' --------------------------------------------------------------------------------------------- FormatTime
  Friend Function FormatTime(ByVal MyDateTime As Date) As String

    ' This procedure formats a supplied .NET DateTime object to a string
    ' using the time format (HH:MM:SS)...

    Return Format(MyDateTime, "HH:mm:ss")

  End Function

  ' --------------------------------------------------------------------------------------------- RecordMessage
  Friend Sub RecordMessage(ByVal ErrorSource As String, ByVal ErrorMethod As String, ByVal ErrorMessage As String, ByVal ErrorLocation As String)

    ' --------------------------------------------------------- Record Error Routine
    Dim objStream As System.IO.FileStream
    Dim objWriter As System.IO.StreamWriter
    Dim strFileName As String = System.IO.Path.Combine(strWinPath, "Errors.log")

    ' --------------------------------------------------------- Open Error File IO
    objStream = New System.IO.FileStream(strFileName, System.IO.FileMode.Append, System.IO.FileAccess.Write)
    objWriter = New System.IO.StreamWriter(objStream)

    ' --------------------------------------------------------- Write Data to Log
    objWriter.WriteLine("The following error occurred on " & FormatDate(Now) & " at " & FormatTime(Now))
    ' Each entry is four lines: the timestamp, the location label, the message, and a blank
    ' separator.
    objWriter.WriteLine(ErrorLocation)
    objWriter.WriteLine(ErrorMessage)
    objWriter.WriteLine(String.Empty)

    ' --------------------------------------------------------- Close Error File IO
    objWriter.Close()
    objWriter = Nothing
    objStream.Close()
    objStream = Nothing

  End Sub

#End Region

End Module
