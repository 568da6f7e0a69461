Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports SQLFacts.General

Module MyDatabase

#Region " System-Wide Variables "

  ' These variables are general-purposed Data objects. As with other
  ' variables, they should be declared and used in the same procedure 
  ' set, as needed.

  ' Note that these objects should be kept global so that they are easily
  ' available to other procedures and objects within the application.
  ' Thus, values can both be returned and then accessed from other objects
  ' with minimal code...

  ' ------------------------------------------------------------ Database Variables
  Friend objDataSet As DataSet              ' Data Collection Set
  Friend objDataTable As DataTable          ' Data Collection Table
  Friend objDataView As DataView            ' Data View Object
  Friend objDataRow As DataRow              ' Data collection Row
  Friend objConnections As DataTable        ' Database Connections
  Friend objDBSolutions As DataTable

  ' ------------------------------------------------------------ Message Switches
  Friend strCodeName As String
  Friend blnReference As Boolean = False

#End Region

#Region " System-Wide Procedures & Subs "

  ''' <summary>
  ''' DoEvents can run other event handlers before this returns. The wait cursor is set afterwards
  ''' because processing events may restore the default cursor.
  ''' </summary>
  Private Sub SupplyApplication()

    ' This procedure essentially tells the system to processing all
    ' events (form, process and hardwarwe). In essence, it returns time
    ' to the operating system so that the application appears to be alive
    ' and functioning. It is called by most interactive objects (buttons, lists, etc.)...

    ' ----------------------------------------------------- Process Events
    Application.DoEvents()

    ' ----------------------------------------------------- Show Wait Cursor
    Cursor.Current = Cursors.WaitCursor

  End Sub

  ''' <summary>
  ''' This runs on the thread that is executing the command, in the middle of Fill. Any event
  ''' handled during DoEvents must not use objCommand or objConnect, which are busy until Fill
  ''' returns.
  ''' </summary>
  Private Sub MessageProcessing(ByVal sender As Object, ByVal args As Data.SqlClient.SqlInfoMessageEventArgs)

    ' This procedure is called whenever SQL Server issues an info message
    ' on the connection, such as during a Backup (WITH INIT) or Restore
    ' (REPLACE). It hands control back to the application so that pending
    ' events are processed while the command is running...

    SupplyApplication()

  End Sub

#End Region

#Region " Standard Procedures & Subs "

  ' --------------------------------------------------------------------------------------------- DBInitialization
  Friend Sub DBInitialization()

    ' This procedure creates database objects in the memory of the machine.
    ' These are based on standard ADO objects, except for DataSet, which are
    ' needed to gain a full degree of flexibility within databased transactions.
    ' It should be voked once during the application's initialization...

    Try
      ' If the connection cannot be opened, the exception is rethrown before the data objects are
      ' created, so they stay Nothing.
      Call General.DBInitialization()
      objDataSet = New DataSet
      objDataTable = New DataTable
      objDataView = New DataView
    Catch ex As Exception
      RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "MyDatabase / DBInitialization")
      Throw
    End Try

  End Sub

  ' --------------------------------------------------------------------------------------------- CleanTermination
  Friend Sub CleanTermination()

    ' This procedure essentially terminates all connections (and related objects)
    ' associated with the application. It is invoked upon exit of the application...

    ' ---------------------------------------------------------------- Terminate
    Try
      ' If General.CleanTermination rethrows, the data objects below are not released.
      General.CleanTermination()
      objConnections = Nothing
      objDataRow = Nothing
      objDataView = Nothing
      objDataTable = Nothing
      objDataSet = Nothing
    Catch ex As Exception
      RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "MyDatabase / CleanTermination")
      Throw
    End Try

  End Sub

  ' --------------------------------------------------------------------------------------------- GetDBSolutions
  Friend Sub GetDBSolutions()

    ' This procedure retrieves the names of the user databases known to the
    ' system at the current connection point. System databases, replication
    ' databases, report server databases and offline databases are left out...

    Try
      ' A new table is made on each call, so any earlier reference to objDBSolutions keeps its old
      ' rows.
      objDBSolutions = New DataTable
      objDBSolutions.TableName = "MyDBSolutions"

      ' Only the ItemName column is returned. The name exclusions are compared using the server's
      ' collation, so their case sensitivity follows the server.
      Call General.GetDataTableFromSQLCode("SELECT D.name AS ItemName " & _
                                   "FROM master.sys.databases AS D " & _
                                   "WHERE D.name NOT IN ('master', 'model', 'msdb', 'tempdb', 'Distribution', 'Publication', 'Subscription') " & _
                                   "AND D.name NOT LIKE 'ReportServer%' " & _
                                   "AND DATABASEPROPERTYEX(DB_NAME(D.database_id), 'Status') != 'OFFLINE'", objDBSolutions)
    Catch ex As Exception
      RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "MyDatabase / GetDBSolutions")
      Throw
    End Try

  End Sub

  ' --------------------------------------------------------------------------------------------- GetDataTableFromSQLCode
  Friend Sub GetDataTableFromSQLCode(ByVal SQLCode As String, ByVal DutyTable As String)

    ' This class uses the command (SQL statement) to create a temporary
    ' command object, which is used fill the data. the data is stored into
    ' a new DataTable (named by the sender) within the global DataSet...

    Dim objTable As New DataTable

    Try
      ' The table is added before it is filled, so a failed query still leaves an empty table of
      ' this name in objDataSet. Tables.Add raises DuplicateNameException if the name is already
      ' present, so each name can be used only once while the set holds it.
      objTable.TableName = DutyTable
      objDataSet.Tables.Add(objTable)
      Call General.GetDataTableFromSQLCode(SQLCode, objTable)
    Catch ex As Exception
      RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "MyDatabase / GetDataTableFromSQLCode")
      Throw
    End Try

  End Sub

  ' --------------------------------------------------------------------------------------------- GetDatabaseStructure
  Friend Sub GetDatabaseStructure(ByVal strSQLCode As String)

    ' This procedure executes the command passed to it and fills the global
    ' DataSet with the results. While the command runs, info messages from
    ' the server are handled so that the application keeps processing its
    ' events. This procedure processes database structure retrieval into a
    ' fixed, dedicated spot in order ot avoid recursive use at other points
    ' in the program...


    ' ------------------------------------------------------------------- Process Structure
    Try
      ' The handler is attached only for this fill, so info messages from other queries do not
      ' trigger DoEvents.
      AddHandler objConnect.InfoMessage, AddressOf MessageProcessing
      objDataSet.Clear()
      Call GetDataSetFromSQLCode(strSQLCode, objDataSet)
      ' This extra pass handles input queued during the last part of the fill and shows the wait
      ' cursor again.
      SupplyApplication()

    Catch ex As Exception
      RecordMessage(ex.Source, ex.TargetSite.Name, ex.Message, "MyDatabase / GetDatabaseStructure")
      Throw

    Finally
      RemoveHandler objConnect.InfoMessage, AddressOf MessageProcessing
    End Try

  End Sub

#End Region

End Module
