' SQL Server stand-in: no SQL Server can be had here, so this small program speaks the TDS
' protocol of System.Data.SqlClient on 127.0.0.1 (port from its Port setting) and runs each
' statement on PostgreSQL through Npgsql, with only the rewrites the program's T-SQL needs.
' It is a stand-in, not a SQL engine: no encryption, one statement per request.
Module StandIn

    Sub Main()
        Dim objListener As New TcpListener(IPAddress.Loopback, CInt(ConfigurationManager.AppSettings("Port")))
        Dim strPostgres As String = ConfigurationManager.ConnectionStrings("PostgreSQL").ConnectionString
        objListener.Start()
        Console.WriteLine("SQL Server stand-in listening on " & objListener.LocalEndpoint.ToString())
        Do
            Dim objClient As TcpClient = objListener.AcceptTcpClient()
            Dim objThread As New Thread(Sub() Call New TdsSession(objClient, strPostgres).Serve())
            objThread.IsBackground = True
            objThread.Start()
        Loop
    End Sub

End Module

''' <summary>One client connection: TDS messages in, PostgreSQL statements out.</summary>
Class TdsSession
    Private Const PACKET_SIZE As Integer = 4096
    Private Const RPC_PROCID_EXECUTESQL As Integer = 10
    Private Shared ReadOnly COLLATION As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private objClient As TcpClient
    Private objStream As NetworkStream
    Private strPostgres As String
    Private objPg As NpgsqlConnection
    Private objOut As New List(Of Byte)
    Private bytPacketId As Byte

    Public Sub New(ByVal client As TcpClient, ByVal postgres As String)
        objClient = client
        objStream = client.GetStream()
        strPostgres = postgres
    End Sub

    Public Sub Serve()
        Try
            Do
                Dim bytType As Byte
                Dim bytMessage As Byte() = ReadMessage(bytType)
                If bytMessage Is Nothing Then Exit Do
                ' A pooled connection's reset flag (status 0x08/0x10) needs nothing here: every
                ' statement runs on its own, outside any transaction.
                Select Case bytType
                    Case 18 : SendPreLogin()
                    Case 16 : Login(bytMessage)
                    Case 1 : Batch(bytMessage)
                    Case 3 : Rpc(bytMessage)
                    Case 6 : WriteDone(&HFD, &H20, 0, 0) : Flush()
                    ' Other message types get an error here, among them the transaction-manager
                    ' request (type 14) that SqlClient sends for BeginTransaction, where SQL
                    ' Server would carry them out.
                    Case Else : WriteError("TDS message type " & bytType & " is not supported") : WriteDone(&HFD, 2, 0, 0) : Flush()
                End Select
            Loop
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is SocketException
        Finally
            If objPg IsNot Nothing Then objPg.Dispose()
            objClient.Close()
        End Try
    End Sub

#Region "Packets"
    ''' <summary>Joins packets up to the one marked end of message; Nothing when the client left.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim objMessage As New List(Of Byte)
        Dim bytHeader(7) As Byte
        Do
            If Not ReadExactly(bytHeader) Then Return Nothing
            type = bytHeader(0)
            Dim bytPayload(bytHeader(2) * 256 + bytHeader(3) - 9) As Byte
            If Not ReadExactly(bytPayload) Then Return Nothing
            objMessage.AddRange(bytPayload)
            If (bytHeader(1) And 1) = 1 Then Return objMessage.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal buffer As Byte()) As Boolean
        Dim intRead As Integer = 0
        While intRead < buffer.Length
            Dim intCount As Integer = objStream.Read(buffer, intRead, buffer.Length - intRead)
            If intCount = 0 Then Return False
            intRead += intCount
        End While
        Return True
    End Function

    ''' <summary>Sends the tokens written so far as one tabular-result message.</summary>
    Private Sub Flush()
        Dim intOffset As Integer = 0
        Do
            Dim intCount As Integer = Math.Min(PACKET_SIZE - 8, objOut.Count - intOffset)
            Dim blnLast As Boolean = intOffset + intCount >= objOut.Count
            Dim intLength As Integer = intCount + 8
            Dim bytPacket As New List(Of Byte) From {4, If(blnLast, 1, 0), CByte(intLength >> 8), CByte(intLength And &HFF), 0, 0, bytPacketId, 0}
            bytPacketId = CByte((bytPacketId + 1) And &HFF)
            bytPacket.AddRange(objOut.GetRange(intOffset, intCount))
            objStream.Write(bytPacket.ToArray(), 0, bytPacket.Count)
            intOffset += intCount
            If blnLast Then Exit Do
        Loop
        objOut.Clear()
    End Sub

    Private Sub W(ByVal ParamArray bytes As Byte())
        objOut.AddRange(bytes)
    End Sub
    Private Sub W16(ByVal value As Integer)
        objOut.AddRange(BitConverter.GetBytes(CUShort(value And &HFFFF)))
    End Sub
    Private Sub W32(ByVal value As Integer)
        objOut.AddRange(BitConverter.GetBytes(value))
    End Sub
    Private Sub W64(ByVal value As Long)
        objOut.AddRange(BitConverter.GetBytes(value))
    End Sub
    ''' <summary>B_VARCHAR: length in characters as one byte, then UTF-16.</summary>
    Private Sub WB(ByVal text As String)
        W(CByte(text.Length))
        objOut.AddRange(Encoding.Unicode.GetBytes(text))
    End Sub
#End Region

#Region "Login"
    Private Sub SendPreLogin()
        ' Options VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS, then their data.
        Dim intData As Integer = 5 * 5 + 1
        Dim intOffset As Integer = intData
        For Each objOption In {New Byte() {0, 6}, New Byte() {1, 1}, New Byte() {2, 1}, New Byte() {3, 0}, New Byte() {4, 1}}
            W(objOption(0), 0, CByte(intOffset), 0, objOption(1))
            intOffset += objOption(1)
        Next
        W(&HFF)
        W(16, 0, 0, 0, 0, 0)
        W(2, 0, 0)
        Flush()
    End Sub

    Private Sub Login(ByVal message As Byte())
        ' LOGIN7: the client's host name becomes the PostgreSQL application_name (host_name()).
        Dim strHost As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 36), BitConverter.ToUInt16(message, 38) * 2)
        Dim objBuilder As New NpgsqlConnectionStringBuilder(strPostgres) With {.ApplicationName = strHost}
        Try
            objPg = New NpgsqlConnection(objBuilder.ConnectionString)
            objPg.Open()
        Catch ex As Exception
            WriteError(ex.Message, 18456)
            WriteDone(&HFD, 2, 0, 0)
            Flush()
            Return
        End Try
        ' The database reported is PostgreSQL's own, not the one the login named, where SQL Server
        ' would switch to the requested database or fail the login when it cannot open it.
        WriteEnvChange(1, objPg.Database, "master")
        W(&HE3) : W16(3 + COLLATION.Length) : W(7, CByte(COLLATION.Length)) : W(COLLATION) : W(0)
        Dim strProgram As String = "SQL Server stand-in"
        W(&HAD) : W16(1 + 4 + 1 + strProgram.Length * 2 + 4) : W(1, &H74, 0, 0, 4) : WB(strProgram) : W(16, 0, 0, 0)
        ' The packet size is always 4096, whatever size the login asked for, where SQL Server
        ' grants the requested size.
        WriteEnvChange(4, PACKET_SIZE.ToString(), PACKET_SIZE.ToString())
        WriteDone(&HFD, 0, 0, 0)
        Flush()
    End Sub

    Private Sub WriteEnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        W(&HE3) : W16(3 + 2 * (newValue.Length + oldValue.Length)) : W(type) : WB(newValue) : WB(oldValue)
    End Sub
#End Region

#Region "Requests"
    Private Sub Batch(ByVal message As Byte())
        Dim intStart As Integer = BitConverter.ToInt32(message, 0)
        Run(Encoding.Unicode.GetString(message, intStart, message.Length - intStart), New List(Of String), New List(Of Object), False)
        Flush()
    End Sub

    ''' <summary>sp_executesql with its parameters, or a stored procedure by name.</summary>
    Private Sub Rpc(ByVal message As Byte())
        Dim intPos As Integer = BitConverter.ToInt32(message, 0)
        Dim intNameLength As Integer = BitConverter.ToUInt16(message, intPos) : intPos += 2
        Dim strProc As String = Nothing
        If intNameLength = &HFFFF Then
            ' Of the numbered system procedures, only sp_executesql (id 10) is accepted, where SQL
            ' Server also takes others such as sp_prepexec.
            If BitConverter.ToUInt16(message, intPos) <> RPC_PROCID_EXECUTESQL Then Throw New NotSupportedException("RPC procedure id " & BitConverter.ToUInt16(message, intPos))
            intPos += 2
        Else
            strProc = Encoding.Unicode.GetString(message, intPos, intNameLength * 2) : intPos += intNameLength * 2
            If strProc.ToLower() = "sp_executesql" Then strProc = Nothing
        End If
        intPos += 2 ' option flags
        Dim objNames As New List(Of String), objValues As New List(Of Object)
        Try
            While intPos < message.Length AndAlso message(intPos) < &H80
                Dim intLength As Integer = message(intPos)
                objNames.Add(Encoding.Unicode.GetString(message, intPos + 1, intLength * 2).TrimStart("@"c).ToLower())
                intPos += 1 + intLength * 2 + 1 ' name, status flags
                objValues.Add(ReadValue(message, intPos))
            End While
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message & " in RPC " & strProc)
            WriteError(ex.Message) : WriteDone(&HFE, 2, 0, 0) : Flush()
            Return
        End Try
        Dim strSql As String
        If strProc Is Nothing Then
            ' @stmt and @params come first; the statement's own parameters follow.
            strSql = CStr(objValues(0))
            objNames.RemoveRange(0, 2) : objValues.RemoveRange(0, 2)
        Else
            Dim strName As String = Regex.Replace(strProc, "^(\[?dbo\]?\.)", "", RegexOptions.IgnoreCase)
            ' A procedure called by name runs as a PostgreSQL function with named arguments, and
            ' output parameters never come back, unlike a SQL Server stored procedure, which
            ' returns them in RETURNVALUE tokens.
            strSql = "select * from dbo." & strName & "(" & String.Join(", ", objNames.Select(Function(n) n & " => @" & n)) & ")"
        End If
        If Run(strSql, objNames, objValues, True) Then
            ' The return status is always 0 here, where SQL Server sends the procedure's own
            ' RETURN value.
            W(&H79) : W32(0)
            WriteDone(&HFE, 0, 0, 0)
        Else
            WriteDone(&HFE, 2, 0, 0)
        End If
        Flush()
    End Sub

    ''' <summary>One parameter's TYPE_INFO and value, for the types SqlClient sends here.</summary>
    Private Function ReadValue(ByVal b As Byte(), ByRef p As Integer) As Object
        Dim bytType As Byte = b(p) : p += 1
        Dim intLength As Integer
        Select Case bytType
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                p += 1
                intLength = b(p) : p += 1
                p += intLength
                If intLength = 0 Then Return DBNull.Value
                Select Case bytType
                    Case &H68 : Return b(p - 1) <> 0
                    Case &H6D : Return If(intLength = 4, CDbl(BitConverter.ToSingle(b, p - 4)), BitConverter.ToDouble(b, p - 8))
                    Case &H6F : Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, p - 8)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, p - 4) * 10 / 3.0))
                End Select
                Select Case intLength
                    Case 1 : Return CInt(b(p - 1))
                    Case 2 : Return CInt(BitConverter.ToInt16(b, p - 2))
                    Case 4 : Return BitConverter.ToInt32(b, p - 4)
                    Case Else : Return BitConverter.ToInt64(b, p - 8)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                Dim intScale As Integer = b(p + 2) : p += 3
                intLength = b(p) : p += 1
                If intLength = 0 Then Return DBNull.Value
                Dim bytMagnitude(intLength - 1) As Byte ' one spare zero byte keeps it positive
                Array.Copy(b, p + 1, bytMagnitude, 0, intLength - 1)
                Dim objMagnitude As New System.Numerics.BigInteger(bytMagnitude)
                Dim decValue As Decimal = Decimal.Parse(objMagnitude.ToString()) / CDec(Math.Pow(10, intScale))
                p += intLength
                Return If(b(p - intLength) = 1, decValue, -decValue)
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim intMax As Integer = BitConverter.ToUInt16(b, p) : p += 2 + 5
                Dim objEncoding As Encoding = If(bytType = &HE7 OrElse bytType = &HEF, Encoding.Unicode, Encoding.Latin1)
                If intMax <> &HFFFF Then
                    intLength = BitConverter.ToUInt16(b, p) : p += 2
                    If intLength = &HFFFF Then Return DBNull.Value
                    p += intLength
                    Return objEncoding.GetString(b, p - intLength, intLength)
                End If
                ' PLP: total length, chunks, zero terminator.
                Dim lngTotal As ULong = BitConverter.ToUInt64(b, p) : p += 8
                If lngTotal = ULong.MaxValue Then Return DBNull.Value
                Dim objText As New List(Of Byte)
                Do
                    intLength = BitConverter.ToInt32(b, p) : p += 4
                    If intLength = 0 Then Exit Do
                    objText.AddRange(New ArraySegment(Of Byte)(b, p, intLength)) : p += intLength
                Loop
                Return objEncoding.GetString(objText.ToArray())
        End Select
        Throw New NotSupportedException("Parameter type 0x" & bytType.ToString("X2") & " is not supported")
    End Function
#End Region

#Region "Statements"
    ''' <summary>The rewrites the program's T-SQL needs, then @name to $n.</summary>
    Private Function Rewrite(ByVal sql As String, ByVal names As List(Of String)) As String
        ' Dropping NOLOCK leaves reads under PostgreSQL's snapshot rules, so they never see
        ' uncommitted rows, as a SQL Server NOLOCK read can.
        sql = Regex.Replace(sql, "\s*with\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\[(\w+)\]", "$1")
        Dim objTop As Match = Regex.Match(sql, "\btop\s+(\d+)\s+", RegexOptions.IgnoreCase)
        If objTop.Success Then sql = sql.Remove(objTop.Index, objTop.Length).TrimEnd(" "c, ";"c, ControlChars.Cr, ControlChars.Lf) & " limit " & objTop.Groups(1).Value
        Dim objExec As Match = Regex.Match(sql, "^\s*exec(?:ute)?\s+(?:dbo\.)?(\w+)\s*(.*?)[\s;]*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If objExec.Success Then sql = "select * from dbo." & objExec.Groups(1).Value & "(" & objExec.Groups(2).Value & ")"
        Return Regex.Replace(sql, "'(?:[^']|'')*'|@(\w+)", Function(m)
                                                                  If Not m.Groups(1).Success OrElse Not names.Contains(m.Groups(1).Value.ToLower()) Then Return m.Value
                                                                  Return "$" & (names.IndexOf(m.Groups(1).Value.ToLower()) + 1)
                                                              End Function)
    End Function

    ''' <summary>Runs one statement and writes its result set or its count; False on an error.</summary>
    Private Function Run(ByVal sql As String, ByVal names As List(Of String), ByVal values As List(Of Object), ByVal inProc As Boolean) As Boolean
        Dim bytDone As Byte = If(inProc, &HFF, &HFD)
        Dim intMore As Integer = If(inProc, 1, 0)
        Try
            Using objCommand As New NpgsqlCommand(Rewrite(sql, names), objPg)
                For Each objValue As Object In values
                    ' Strings and nulls go untyped, so PostgreSQL fits them to what they meet.
                    If TypeOf objValue Is String OrElse objValue Is DBNull.Value Then
                        objCommand.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown, .Value = objValue})
                    Else
                        objCommand.Parameters.Add(New NpgsqlParameter With {.Value = objValue})
                    End If
                Next
                Using objReader As NpgsqlDataReader = objCommand.ExecuteReader()
                    If objReader.FieldCount > 0 AndAlso Not (objReader.FieldCount = 1 AndAlso objReader.GetDataTypeName(0) = "void") Then
                        Dim objRows As New List(Of Object())
                        While objReader.Read()
                            Dim objRow(objReader.FieldCount - 1) As Object
                            objReader.GetValues(objRow)
                            objRows.Add(objRow)
                        End While
                        WriteResultSet(objReader, objRows)
                        WriteDone(bytDone, &H10 Or intMore, &HC1, objRows.Count)
                        Return True
                    End If
                    While objReader.Read()
                    End While
                    WriteDone(bytDone, If(objReader.RecordsAffected >= 0, &H10, 0) Or intMore, 0, Math.Max(objReader.RecordsAffected, 0))
                End Using
            End Using
            Return True
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message & " in: " & sql)
            ' Every statement error goes out as number 50000 with PostgreSQL's message, while SQL
            ' Server gives each error its own number (208 for an unknown object, for example), so
            ' SqlException.Number shows only 50000 here, or 18456 for a failed login.
            WriteError(ex.Message)
            If Not inProc Then WriteDone(&HFD, 2, 0, 0)
            Return False
        End Try
    End Function

    ''' <summary>COLMETADATA and ROW tokens; numbers, bits, floats and dates keep their type, the
    ''' rest goes as nvarchar(max).</summary>
    Private Sub WriteResultSet(ByVal reader As NpgsqlDataReader, ByVal rows As List(Of Object()))
        Dim intCount As Integer = reader.FieldCount
        Dim objTypes(intCount - 1) As Type
        Dim intScales(intCount - 1) As Integer
        W(&H81) : W16(intCount)
        For i As Integer = 0 To intCount - 1
            objTypes(i) = reader.GetFieldType(i)
            W32(0) : W16(1)
            Select Case objTypes(i)
                Case GetType(Short) : W(&H26, 2)
                Case GetType(Integer) : W(&H26, 4)
                Case GetType(Long) : W(&H26, 8)
                Case GetType(Double), GetType(Single) : W(&H6D, 8)
                Case GetType(Boolean) : W(&H68, 1)
                Case GetType(DateTime) : W(&H6F, 8)
                Case GetType(Decimal)
                    For Each objRow As Object() In rows
                        If objRow(i) IsNot DBNull.Value Then intScales(i) = Math.Max(intScales(i), (Decimal.GetBits(CDec(objRow(i)))(3) >> 16) And &HFF)
                    Next
                    ' Decimal columns are declared with precision 38 and the largest scale found
                    ' in the rows, not the declared precision and scale that SQL Server reports;
                    ' an all-null column gets scale 0.
                    W(&H6A, 17, 38, CByte(intScales(i)))
                Case Else
                    objTypes(i) = GetType(String)
                    W(&HE7) : W16(&HFFFF) : W(COLLATION)
            End Select
            WB(reader.GetName(i))
        Next
        For Each objRow As Object() In rows
            W(&HD1)
            For i As Integer = 0 To intCount - 1
                Dim objValue As Object = objRow(i)
                If objValue Is DBNull.Value Then
                    If objTypes(i) Is GetType(String) Then W64(-1) Else W(0)
                    Continue For
                End If
                Select Case objTypes(i)
                    Case GetType(Short) : W(2) : W16(CShort(objValue))
                    Case GetType(Integer) : W(4) : W32(CInt(objValue))
                    Case GetType(Long) : W(8) : W64(CLng(objValue))
                    Case GetType(Double), GetType(Single) : W(8) : objOut.AddRange(BitConverter.GetBytes(CDbl(objValue)))
                    Case GetType(Boolean) : W(1, If(CBool(objValue), 1, 0))
                    Case GetType(DateTime)
                        Dim dteValue As DateTime = CDate(objValue)
                        W(8) : W32((dteValue.Date - New DateTime(1900, 1, 1)).Days)
                        W32(CInt(Math.Round(dteValue.TimeOfDay.TotalMilliseconds * 3 / 10)))
                    Case GetType(Decimal)
                        Dim decValue As Decimal = CDec(objValue)
                        Dim intBits As Integer() = Decimal.GetBits(decValue)
                        Dim objMagnitude As System.Numerics.BigInteger = (New System.Numerics.BigInteger(CUInt(intBits(2) And &HFFFFFFFFL)) << 64) + (New System.Numerics.BigInteger(CUInt(intBits(1) And &HFFFFFFFFL)) << 32) + New System.Numerics.BigInteger(CUInt(intBits(0) And &HFFFFFFFFL))
                        objMagnitude *= System.Numerics.BigInteger.Pow(10, intScales(i) - ((intBits(3) >> 16) And &HFF))
                        Dim bytMagnitude(15) As Byte
                        objMagnitude.ToByteArray(True, False).CopyTo(bytMagnitude, 0)
                        W(17, If(decValue < 0, 0, 1)) : W(bytMagnitude)
                    Case Else
                        Dim bytText As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(objValue, Globalization.CultureInfo.InvariantCulture))
                        W64(bytText.Length)
                        If bytText.Length > 0 Then W32(bytText.Length) : W(bytText)
                        W32(0)
                End Select
            Next
        Next
    End Sub

    Private Sub WriteDone(ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
        W(token) : W16(status) : W16(command) : W64(count)
    End Sub

    ''' <summary>ERROR token, class 16, so that SqlClient raises a SqlException with the text.</summary>
    Private Sub WriteError(ByVal text As String, Optional ByVal number As Integer = 50000)
        If text.Length > 4000 Then text = text.Substring(0, 4000)
        Dim strServer As String = "standin"
        W(&HAA) : W16(4 + 1 + 1 + 2 + text.Length * 2 + 1 + strServer.Length * 2 + 1 + 4)
        W32(number) : W(1, 16) : W16(text.Length) : objOut.AddRange(Encoding.Unicode.GetBytes(text))
        WB(strServer) : WB("") : W32(1)
    End Sub
#End Region

End Class
