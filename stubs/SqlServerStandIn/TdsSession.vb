' Part of the SQL Server stand-in: one client connection. It speaks as much of TDS 7.4 as the
' program's SqlClient needs (PRELOGIN without encryption, LOGIN7, SQL batches) and hands the real
' work on to PostgreSQL through Npgsql: PostgreSQL checks the sign-in and runs the batches, and
' each result set comes back with its column names, integers and decimals as numbers, all other
' values as text.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Npgsql.PostgresTypes

Friend Class TdsSession

    ' SQL_Latin1_General_CP1_CI_AS, sent with the sign-in and with every text column.
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    ' T-SQL's way to roll back whatever is open, which PostgreSQL does not parse.
    Private Shared ReadOnly RollbackLoop As New Regex("^\s*WHILE\s+@@TRANCOUNT\s*>\s*0\s+ROLLBACK(\s+TRAN(SACTION)?)?\s*;?\s*$", RegexOptions.IgnoreCase)

    Private ReadOnly objClient As TcpClient
    Private ReadOnly objStream As NetworkStream
    Private ReadOnly objReply As New MemoryStream
    Private ReadOnly objWriter As New BinaryWriter(objReply, Encoding.Unicode)
    Private intPacketSize As Integer = 4096
    Private objPostgres As NpgsqlConnection

    Friend Sub New(ByVal Client As TcpClient)
        objClient = Client
        objStream = Client.GetStream()
    End Sub

    Friend Sub Run()
        Try
            Dim bytType As Byte
            Dim aryData As Byte() = ReadMessage(bytType)
            Do While aryData IsNot Nothing
                Select Case bytType
                    Case 18 : WritePreLogin()
                    Case 16 : If Not Login(aryData) Then Exit Do
                    Case 1 : Batch(aryData)
                    Case 6 : WriteDone(&H20, 0) : SendReply()     ' attention: nothing runs in the background
                End Select
                aryData = ReadMessage(bytType)
            Loop
        Catch ex As IOException
            ' the client went away
        Finally
            If objPostgres IsNot Nothing Then objPostgres.Dispose()
            objClient.Close()
        End Try
    End Sub

    ' ------------------------------------------------------------------------------- Packets

    Private Function ReadMessage(ByRef MessageType As Byte) As Byte()
        Dim objMessage As New MemoryStream
        Dim aryHeader(7) As Byte
        Do
            If Not ReadFully(aryHeader) Then Return Nothing
            MessageType = aryHeader(0)
            Dim aryBody((aryHeader(2) * 256 + aryHeader(3)) - 9) As Byte
            If Not ReadFully(aryBody) Then Return Nothing
            objMessage.Write(aryBody, 0, aryBody.Length)
        Loop Until (aryHeader(1) And 1) = 1
        Return objMessage.ToArray()
    End Function

    Private Function ReadFully(ByVal Buffer As Byte()) As Boolean
        Dim intRead As Integer = 0
        Do While intRead < Buffer.Length
            Dim intCount As Integer = objStream.Read(Buffer, intRead, Buffer.Length - intRead)
            If intCount = 0 Then Return False
            intRead += intCount
        Loop
        Return True
    End Function

    ' Sends the reply gathered in objReply as tabular-result packets of the agreed size.
    Private Sub SendReply()
        objWriter.Flush()
        Dim aryData As Byte() = objReply.ToArray()
        Dim intOffset As Integer = 0
        Dim bytPacket As Byte = 1
        Do
            Dim intCount As Integer = Math.Min(intPacketSize - 8, aryData.Length - intOffset)
            Dim intLength As Integer = intCount + 8
            Dim bytStatus As Byte = CByte(If(intOffset + intCount = aryData.Length, 1, 0))
            objStream.Write(New Byte() {4, bytStatus, CByte(intLength >> 8), CByte(intLength And 255), 0, 0, bytPacket, 0}, 0, 8)
            objStream.Write(aryData, intOffset, intCount)
            intOffset += intCount
            bytPacket = CByte((bytPacket + 1) Mod 256)
        Loop While intOffset < aryData.Length
        objReply.SetLength(0)
    End Sub

    ' ------------------------------------------------------------------------------- Sign-in

    Private Sub WritePreLogin()
        ' VERSION, ENCRYPTION (not supported, so the whole session stays in clear), INSTOPT, MARS.
        Dim aryOptions As Byte()() = {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim aryTokens As Byte() = {0, 1, 2, 4}
        Dim intOffset As Integer = aryOptions.Length * 5 + 1
        For intFrom As Integer = 0 To aryOptions.Length - 1
            objWriter.Write(New Byte() {aryTokens(intFrom), CByte(intOffset >> 8), CByte(intOffset And 255), 0, CByte(aryOptions(intFrom).Length)})
            intOffset += aryOptions(intFrom).Length
        Next
        objWriter.Write(CByte(&HFF))
        For Each aryOption As Byte() In aryOptions
            objWriter.Write(aryOption)
        Next
        SendReply()
    End Sub

    ' Hands LOGIN7's account, password, database and application name on to PostgreSQL.
    Private Function Login(ByVal Data As Byte()) As Boolean
        Dim strUser As String = LoginText(Data, 40)
        Dim strDatabase As String = LoginText(Data, 68)
        intPacketSize = BitConverter.ToInt32(Data, 8)

        ' The password travels with each byte's halves swapped and XORed with A5.
        Dim aryPassword(BitConverter.ToUInt16(Data, 46) * 2 - 1) As Byte
        For intFrom As Integer = 0 To aryPassword.Length - 1
            Dim bytValue As Integer = Data(BitConverter.ToUInt16(Data, 44) + intFrom) Xor &HA5
            aryPassword(intFrom) = CByte(((bytValue << 4) Or (bytValue >> 4)) And 255)
        Next

        Try
            If BitConverter.ToUInt16(Data, 80) > 0 Then Throw New InvalidOperationException("Windows (SSPI) sign-in needs a Windows domain, which this stand-in does not have.")
            Dim objBuilder As New NpgsqlConnectionStringBuilder With {
                .Host = If(Environment.GetEnvironmentVariable("PGHOST"), "127.0.0.1"),
                .Port = CInt(If(Environment.GetEnvironmentVariable("PGPORT"), "5432")),
                .Username = strUser,
                .Password = Encoding.Unicode.GetString(aryPassword),
                .ApplicationName = LoginText(Data, 48),
                .Pooling = False}
            ' With no database in LOGIN7, SQL Server would use the login's default database; here
            ' the database is left unset, so PostgreSQL uses its own default, the database named
            ' after the user.
            If strDatabase <> String.Empty Then objBuilder.Database = strDatabase
            objPostgres = New NpgsqlConnection(objBuilder.ConnectionString)
            objPostgres.Open()
        Catch ex As Exception
            WriteError(18456, 14, "Login failed for user '" & strUser & "'. " & ex.Message)
            WriteDone(2, 0)
            SendReply()
            Return False
        End Try

        WriteEnvChange(1, objPostgres.Database, String.Empty)
        objWriter.Write(New Byte() {CByte(&HE3), 8, 0, 7, 5})
        objWriter.Write(Collation)
        objWriter.Write(CByte(0))
        Dim aryName As Byte() = Encoding.Unicode.GetBytes("SQL Server stand-in")
        objWriter.Write(CByte(&HAD))
        objWriter.Write(CShort(10 + aryName.Length))
        objWriter.Write(New Byte() {CByte(1), CByte(&H74), 0, 0, 4, CByte(aryName.Length \ 2)})
        objWriter.Write(aryName)
        objWriter.Write(New Byte() {CByte(16), 0, 0, 0})
        WriteEnvChange(4, CStr(intPacketSize), "4096")
        WriteDone(0, 0)
        SendReply()
        Return True
    End Function

    Private Shared Function LoginText(ByVal Data As Byte(), ByVal Position As Integer) As String
        Return Encoding.Unicode.GetString(Data, BitConverter.ToUInt16(Data, Position), BitConverter.ToUInt16(Data, Position + 2) * 2)
    End Function

    ' ------------------------------------------------------------------------------- Batches

    Private Sub Batch(ByVal Data As Byte())
        Dim intHeaders As Integer = BitConverter.ToInt32(Data, 0)
        Dim strSQL As String = Encoding.Unicode.GetString(Data, intHeaders, Data.Length - intHeaders)
        If RollbackLoop.IsMatch(strSQL) Then strSQL = "ROLLBACK"

        Try
            Using objCommand As New NpgsqlCommand(strSQL, objPostgres)
                objCommand.AllResultTypesAreUnknown = True     ' every value as PostgreSQL's own text
                objCommand.CommandTimeout = 0
                Using objReader As NpgsqlDataReader = objCommand.ExecuteReader()
                    Do
                        If objReader.FieldCount > 0 Then WriteResult(objReader)
                    Loop While objReader.NextResult()
                End Using
            End Using
            WriteDone(0, 0)
        Catch ex As PostgresException
            ' Every PostgreSQL error becomes error number 50000 at severity 16 with only the
            ' message text, where SQL Server would send that error's own number, state, server
            ' name and line.
            WriteError(50000, 16, ex.MessageText)
            WriteDone(2, 0)
        End Try
        SendReply()
    End Sub

    ' One result set: COLMETADATA, a ROW for each row and a DONE that counts them. A column is
    ' sent as an integer (its size in bytes), a decimal (-1, with the largest scale its values
    ' have) or text (0).
    Private Sub WriteResult(ByVal Reader As NpgsqlDataReader)
        Dim intTotal As Integer = Reader.FieldCount - 1
        Dim aryKinds(intTotal) As Integer
        Dim aryScales(intTotal) As Integer
        Dim objRows As New List(Of String())
        For intFrom As Integer = 0 To intTotal
            Dim objType As PostgresType = Reader.GetPostgresType(intFrom)
            If TypeOf objType Is PostgresDomainType Then objType = DirectCast(objType, PostgresDomainType).BaseType
            Select Case objType.Name
                Case "smallint" : aryKinds(intFrom) = 2
                Case "integer" : aryKinds(intFrom) = 4
                Case "bigint" : aryKinds(intFrom) = 8
                Case "numeric" : aryKinds(intFrom) = -1
            End Select
        Next
        Do While Reader.Read()
            Dim aryRow(intTotal) As String
            For intFrom As Integer = 0 To intTotal
                If Not Reader.IsDBNull(intFrom) Then aryRow(intFrom) = Reader.GetString(intFrom)
                If aryKinds(intFrom) = -1 AndAlso aryRow(intFrom) IsNot Nothing AndAlso aryRow(intFrom).Contains(".") Then
                    aryScales(intFrom) = Math.Max(aryScales(intFrom), aryRow(intFrom).Length - aryRow(intFrom).IndexOf(".") - 1)
                End If
            Next
            objRows.Add(aryRow)
        Loop

        objWriter.Write(CByte(&H81))
        objWriter.Write(CShort(intTotal + 1))
        For intFrom As Integer = 0 To intTotal
            objWriter.Write(0)                       ' user type
            objWriter.Write(CShort(1))               ' nullable
            Select Case aryKinds(intFrom)
                Case 0
                    objWriter.Write(New Byte() {CByte(&HE7), CByte(&HFF), CByte(&HFF)})    ' nvarchar(max)
                    objWriter.Write(Collation)
                ' Precision is always 38, and the scale is the longest fraction among the values
                ' actually sent, where SQL Server reports the column's declared precision and
                ' scale; a numeric column whose values have no point, or are all null, gets scale
                ' 0.
                Case -1 : objWriter.Write(New Byte() {CByte(&H6A), 17, 38, CByte(aryScales(intFrom))})
                Case Else : objWriter.Write(New Byte() {CByte(&H26), CByte(aryKinds(intFrom))})
            End Select
            WriteName(Reader.GetName(intFrom))
        Next

        For Each aryRow As String() In objRows
            objWriter.Write(CByte(&HD1))
            For intFrom As Integer = 0 To intTotal
                WriteValue(aryRow(intFrom), aryKinds(intFrom), aryScales(intFrom))
            Next
        Next
        WriteDone(&H11, objRows.Count)              ' more results follow; the count is valid
    End Sub

    Private Sub WriteValue(ByVal Value As String, ByVal Kind As Integer, ByVal Scale As Integer)
        If Kind = 0 Then
            If Value Is Nothing Then
                objWriter.Write(-1L)
            Else
                Dim aryText As Byte() = Encoding.Unicode.GetBytes(Value)
                objWriter.Write(CLng(aryText.Length))
                If aryText.Length > 0 Then
                    objWriter.Write(aryText.Length)
                    objWriter.Write(aryText)
                End If
                objWriter.Write(0)
            End If
        ElseIf Value Is Nothing Then
            objWriter.Write(CByte(0))
        ElseIf Kind > 0 Then
            objWriter.Write(CByte(Kind))
            objWriter.Write(BitConverter.GetBytes(Long.Parse(Value)), 0, Kind)
        Else
            ' sign, then the value times 10^scale as a 16-byte unsigned integer
            Dim intPoint As Integer = (Value & ".").IndexOf(".")
            Dim strDigits As String = Value.Replace(".", String.Empty).TrimStart("-"c) & New String("0"c, Scale - Math.Max(0, Value.Length - intPoint - 1))
            Dim aryValue(15) As Byte
            Dim aryDigits As Byte() = BigInteger.Parse(strDigits).ToByteArray()
            Array.Copy(aryDigits, aryValue, Math.Min(16, aryDigits.Length))
            objWriter.Write(New Byte() {CByte(17), CByte(If(Value.StartsWith("-"), 0, 1))})
            objWriter.Write(aryValue)
        End If
    End Sub

    ' ------------------------------------------------------------------------------- Tokens

    Private Sub WriteDone(ByVal Status As Short, ByVal Count As Long)
        objWriter.Write(CByte(&HFD))
        objWriter.Write(Status)
        objWriter.Write(CShort(0))
        objWriter.Write(Count)
    End Sub

    Private Sub WriteError(ByVal Number As Integer, ByVal Severity As Byte, ByVal Message As String)
        objWriter.Write(CByte(&HAA))
        objWriter.Write(CShort(4 + 1 + 1 + 2 + Message.Length * 2 + 1 + 1 + 4))
        objWriter.Write(Number)
        objWriter.Write(New Byte() {CByte(1), Severity})
        objWriter.Write(CShort(Message.Length))
        objWriter.Write(Encoding.Unicode.GetBytes(Message))
        objWriter.Write(New Byte() {CByte(0), CByte(0)})         ' server and procedure names
        objWriter.Write(1)
    End Sub

    Private Sub WriteEnvChange(ByVal Kind As Byte, ByVal NewValue As String, ByVal OldValue As String)
        objWriter.Write(CByte(&HE3))
        objWriter.Write(CShort(3 + (NewValue.Length + OldValue.Length) * 2))
        objWriter.Write(Kind)
        WriteName(NewValue)
        WriteName(OldValue)
    End Sub

    Private Sub WriteName(ByVal Name As String)
        objWriter.Write(CByte(Name.Length))
        objWriter.Write(Encoding.Unicode.GetBytes(Name))
    End Sub

End Class
