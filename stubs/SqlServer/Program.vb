' A stand-in for SQL Server: it speaks just enough TDS 7.4 (MS-TDS) for this project's
' System.Data.SqlClient under Mono and runs every statement on PostgreSQL through Npgsql.
' It is not SQL Server: only what the project's SQL needs is there.
' Usage: SqlServer [port] [PostgreSQL connection string]; SQLSERVER_PORT and PG_CONNECTION serve too.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql
Imports NpgsqlTypes

Module Program

    Friend strPgConn As String

    ' The SQL Server built-ins that the project's SQL uses and PostgreSQL lacks.
    Private Const conBuiltIns As String =
        "DO $$ BEGIN CREATE DOMAIN datetime AS timestamp(3); EXCEPTION WHEN duplicate_object THEN NULL; END $$;" &
        "CREATE OR REPLACE FUNCTION str(numeric) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT lpad(round($1)::text, 10) $$;" &
        "DO $$ BEGIN CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat); EXCEPTION WHEN duplicate_function THEN NULL; END $$;"

    Sub Main(ByVal parArgs() As String)
        Dim intPort As Integer = CInt(If(parArgs.Length > 0, parArgs(0), If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330")))
        strPgConn = If(parArgs.Length > 1, parArgs(1), If(Environment.GetEnvironmentVariable("PG_CONNECTION"), "Host=127.0.0.1;Port=55432;Username=postgres;Database=appctrl"))

        Using objCn As New NpgsqlConnection(strPgConn)
            objCn.Open()
            Using objCm As New NpgsqlCommand(conBuiltIns, objCn)
                objCm.ExecuteNonQuery()
            End Using
        End Using

        Dim objListener As New TcpListener(IPAddress.Loopback, intPort)
        objListener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & intPort)
        Do
            Dim objClient As TcpClient = objListener.AcceptTcpClient()
            Dim objThread As New Thread(Sub() Call New TdsSession(objClient).Run())
            objThread.IsBackground = True
            objThread.Start()
        Loop
    End Sub

End Module

''' <summary>
''' One client connection: its TDS messages and its own PostgreSQL connection.
''' </summary>
Friend Class TdsSession

    Private ReadOnly objClient As TcpClient
    Private ReadOnly objStream As NetworkStream
    Private objPg As NpgsqlConnection
    Private objTrans As NpgsqlTransaction
    Private lngTransId As Long = 0
    Private Const conPacketSize As Integer = 4096
    ' Latin1_General_CI_AS, the collation sent with every text column.
    Private Shared ReadOnly bytCollation() As Byte = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub New(ByVal parClient As TcpClient)
        objClient = parClient
        objStream = parClient.GetStream()
    End Sub

#Region "Messages"
    Public Sub Run()
        Try
            objPg = New NpgsqlConnection(strPgConn)
            objPg.Open()
            Do
                Dim bytType As Byte, bolReset As Boolean
                Dim bytMsg() As Byte = ReadMessage(bytType, bolReset)
                If bytMsg Is Nothing Then Exit Do
                If bolReset Then ResetSession()
                Select Case bytType
                    Case &H12 : Send(PreLoginReply())
                    ' Any login is accepted. The user name, password and requested database in the
                    ' message are never read, unlike SQL Server, which authenticates the login and
                    ' switches to the requested database.
                    Case &H10 : Send(LoginReply(bolReset))
                    Case &H1 : Send(RunBatch(Encoding.Unicode.GetString(bytMsg, SkipAllHeaders(bytMsg), bytMsg.Length - SkipAllHeaders(bytMsg))))
                    Case &H3 : Send(RunRpc(bytMsg))
                    Case &HE : Send(RunTransRequest(bytMsg))
                    ' An attention is answered at once with a DONE that carries the attention
                    ' flag, but nothing is cancelled. Requests run one at a time on this thread,
                    ' so the earlier statement has already finished, whereas SQL Server stops the
                    ' running batch.
                    Case &H6 : Send(DoneToken(&HFD, &H20, 0, 0))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Finally
            If objPg IsNot Nothing Then objPg.Dispose()
            objClient.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads packets up to the one marked end of message; Nothing when the client has gone.
    ''' </summary>
    Private Function ReadMessage(ByRef parType As Byte, ByRef parReset As Boolean) As Byte()
        Dim objMsg As New MemoryStream
        Dim bytHead(7) As Byte
        parReset = False
        Do
            If Not ReadFully(bytHead, 8) Then Return Nothing
            parType = bytHead(0)
            If (bytHead(1) And &H8) <> 0 Then parReset = True
            Dim intLen As Integer = (CInt(bytHead(2)) << 8 Or bytHead(3)) - 8
            Dim bytBody(intLen - 1) As Byte
            If intLen > 0 AndAlso Not ReadFully(bytBody, intLen) Then Return Nothing
            objMsg.Write(bytBody, 0, intLen)
            If (bytHead(1) And &H1) <> 0 Then Return objMsg.ToArray()
        Loop
    End Function

    Private Function ReadFully(ByVal parBuf() As Byte, ByVal parLen As Integer) As Boolean
        Dim intRead As Integer = 0
        Do While intRead < parLen
            Dim intN As Integer = objStream.Read(parBuf, intRead, parLen - intRead)
            If intN <= 0 Then Return False
            intRead += intN
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Sends a tabular result in packets of the negotiated size.
    ''' </summary>
    Private Sub Send(ByVal parData() As Byte)
        Dim intPos As Integer = 0, bytId As Byte = 1
        Do
            Dim intLen As Integer = Math.Min(conPacketSize - 8, parData.Length - intPos)
            Dim bytPacket(intLen + 7) As Byte
            bytPacket(0) = &H4
            bytPacket(1) = If(intPos + intLen >= parData.Length, CByte(1), CByte(0))
            bytPacket(2) = CByte((intLen + 8) >> 8) : bytPacket(3) = CByte((intLen + 8) And &HFF)
            bytPacket(4) = 0 : bytPacket(5) = &H33 : bytPacket(6) = bytId : bytPacket(7) = 0
            Array.Copy(parData, intPos, bytPacket, 8, intLen)
            objStream.Write(bytPacket, 0, bytPacket.Length)
            intPos += intLen : bytId = CByte((bytId + 1) And &HFF)
        Loop While intPos < parData.Length
    End Sub

    Private Shared Function SkipAllHeaders(ByVal parMsg() As Byte) As Integer
        Return BitConverter.ToInt32(parMsg, 0)
    End Function

    Private Sub ResetSession()
        ' A reset flag on a packet header only rolls back an open transaction here. SQL Server's
        ' connection reset also restores session settings and drops temporary objects.
        If objTrans IsNot Nothing Then objTrans.Rollback() : objTrans = Nothing
    End Sub
#End Region

#Region "Login"
    Private Function PreLoginReply() As Byte()
        ' VERSION, ENCRYPTION (not supported, so no TLS), INSTOPT and MARS, then the terminator.
        Dim objW As New TdsWriter
        objW.Bytes(0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF)
        objW.Bytes(15, 0, 7, &HD0, 0, 0, 2, 0, 0)
        Return objW.ToArray()
    End Function

    Private Function LoginReply(ByVal parReset As Boolean) As Byte()
        Dim objW As New TdsWriter
        EnvChange(objW, 1, objPg.Database, "master")
        EnvChange(objW, 2, "us_english", "")
        objW.Byte(&HE3) : objW.Word(3 + bytCollation.Length) : objW.Byte(7) : objW.Byte(CByte(bytCollation.Length)) : objW.Bytes(bytCollation) : objW.Byte(0)
        ' The packet size is always 4096, and the size the client asks for in its login is
        ' ignored. SQL Server answers with the negotiated size.
        EnvChange(objW, 4, conPacketSize.ToString(), conPacketSize.ToString())
        Dim objAck As New TdsWriter
        ' The login acknowledgement always reports the same fixed TDS and server version, whatever
        ' the client offered.
        objAck.Byte(1) : objAck.Bytes(&H74, 0, 0, 4) : objAck.BVarChar("Microsoft SQL Server") : objAck.Bytes(15, 0, 7, &HD0)
        objW.Byte(&HAD) : objW.Word(objAck.Length) : objW.Bytes(objAck.ToArray())
        objW.Bytes(DoneToken(&HFD, 0, 0, 0))
        Return objW.ToArray()
    End Function

    Private Shared Sub EnvChange(ByVal parW As TdsWriter, ByVal parType As Byte, ByVal parNew As String, ByVal parOld As String)
        parW.Byte(&HE3) : parW.Word(3 + 2 * (parNew.Length + parOld.Length)) : parW.Byte(parType)
        parW.BVarChar(parNew) : parW.BVarChar(parOld)
    End Sub
#End Region

#Region "Requests"
    Private Function RunBatch(ByVal parSql As String) As Byte()
        Using objCm As New NpgsqlCommand(parSql, objPg, objTrans)
            Return RunCommand(objCm, False)
        End Using
    End Function

    ''' <summary>
    ''' sp_executesql: the statement, its declarations and each parameter in SqlClient's types.
    ''' </summary>
    Private Function RunRpc(ByVal parMsg() As Byte) As Byte()
        Dim objR As New TdsReader(parMsg, SkipAllHeaders(parMsg))
        Dim intNameLen As Integer = objR.Word()
        ' The procedure name or ID is read and discarded, so every RPC runs as if it were
        ' sp_executesql. SQL Server runs the procedure that was named.
        If intNameLen = &HFFFF Then objR.Word() Else objR.Chars(intNameLen)
        objR.Word()
        Dim strSql As String = Nothing
        Using objCm As New NpgsqlCommand()
            Dim intParam As Integer = 0
            Do While Not objR.AtEnd
                Dim strName As String = objR.Chars(objR.Byte())
                objR.Byte()
                Dim objValue As Object = objR.TypedValue()
                ' Parameter 0 is taken as the statement text. Parameter 1, the declaration list,
                ' is skipped, so declared types and sizes play no part in how values are passed.
                If intParam = 0 Then
                    strSql = CStr(objValue)
                ElseIf intParam > 1 Then
                    objCm.Parameters.Add(NewParameter(strName.TrimStart("@"c), objValue))
                End If
                intParam += 1
            Loop
            objCm.CommandText = strSql
            objCm.Connection = objPg
            objCm.Transaction = objTrans
            Return RunCommand(objCm, True)
        End Using
    End Function

    ''' <summary>
    ''' Text and NULL go in untyped, so PostgreSQL converts them as SQL Server would.
    ''' </summary>
    Private Shared Function NewParameter(ByVal parName As String, ByVal parValue As Object) As NpgsqlParameter
        Dim objP As New NpgsqlParameter(parName, parValue)
        If parValue Is DBNull.Value OrElse TypeOf parValue Is String Then
            objP.NpgsqlDbType = NpgsqlDbType.Unknown
            If TypeOf parValue Is String Then objP.Value = parValue
        ElseIf TypeOf parValue Is DateTime Then
            objP.NpgsqlDbType = NpgsqlDbType.Timestamp
        End If
        Return objP
    End Function

    Private Function RunTransRequest(ByVal parMsg() As Byte) As Byte()
        Dim intType As Integer = BitConverter.ToUInt16(parMsg, SkipAllHeaders(parMsg))
        Dim objW As New TdsWriter
        Dim bytId() As Byte
        Select Case intType
            Case 5
                ' The isolation level carried in the begin-transaction request is ignored, and the
                ' transaction is opened without one. SQL Server applies the requested level.
                objTrans = objPg.BeginTransaction()
                lngTransId += 1
                bytId = BitConverter.GetBytes(lngTransId)
                objW.Byte(&HE3) : objW.Word(11) : objW.Byte(8) : objW.Byte(8) : objW.Bytes(bytId) : objW.Byte(0)
            Case 7, 8
                If objTrans IsNot Nothing Then
                    If intType = 7 Then objTrans.Commit() Else objTrans.Rollback()
                    objTrans = Nothing
                End If
                bytId = BitConverter.GetBytes(lngTransId)
                objW.Byte(&HE3) : objW.Word(11) : objW.Byte(CByte(If(intType = 7, 9, 10))) : objW.Byte(0) : objW.Byte(8) : objW.Bytes(bytId)
        End Select
        objW.Bytes(DoneToken(&HFD, 0, 0, 0))
        Return objW.ToArray()
    End Function

    ''' <summary>
    ''' Runs the command on PostgreSQL and answers with its rows and counts, or with its error.
    ''' </summary>
    Private Function RunCommand(ByVal parCm As NpgsqlCommand, ByVal parRpc As Boolean) As Byte()
        Dim objW As New TdsWriter
        Dim bytDone As Byte = If(parRpc, CByte(&HFF), CByte(&HFD))
        Try
            Using objReader As NpgsqlDataReader = parCm.ExecuteReader()
                Dim bolAny As Boolean = False
                Do
                    If objReader.FieldCount > 0 Then
                        Dim intRows As Integer = WriteRows(objW, objReader, parCm.CommandText)
                        objW.Bytes(DoneToken(bytDone, &H11, &HC1, intRows))
                        bolAny = True
                    End If
                Loop While objReader.NextResult()
                If Not bolAny Then objW.Bytes(DoneToken(bytDone, &H11, &HC3, Math.Max(objReader.RecordsAffected, 0)))
            End Using
        Catch ex As PostgresException
            WriteError(objW, ex.MessageText)
            objW.Bytes(DoneToken(bytDone, &H3, 0, 0))
        Catch ex As NpgsqlException
            WriteError(objW, ex.Message)
            objW.Bytes(DoneToken(bytDone, &H3, 0, 0))
        End Try
        If parRpc Then
            ' The RPC reply always carries a return status of 0 and no output parameters, whatever
            ' the statement did.
            objW.Byte(&H79) : objW.Int(0)
            objW.Bytes(DoneToken(&HFE, 0, 0, 0))
        Else
            ' The last DONE carries no "more" flag.
            Dim bytAll() As Byte = objW.ToArray()
            bytAll(bytAll.Length - 12) = CByte(bytAll(bytAll.Length - 12) And &HFE)
            Return bytAll
        End If
        Return objW.ToArray()
    End Function

    Private Shared Function DoneToken(ByVal parToken As Byte, ByVal parStatus As Integer, ByVal parCmd As Integer, ByVal parCount As Long) As Byte()
        Dim objW As New TdsWriter
        objW.Byte(parToken) : objW.Word(parStatus) : objW.Word(parCmd) : objW.Long(parCount)
        Return objW.ToArray()
    End Function

    Private Shared Sub WriteError(ByVal parW As TdsWriter, ByVal parMessage As String)
        Dim objE As New TdsWriter
        objE.Int(50000) : objE.Byte(1) : objE.Byte(16)
        objE.Word(parMessage.Length) : objE.Bytes(Encoding.Unicode.GetBytes(parMessage))
        objE.BVarChar("SqlServerStandIn") : objE.BVarChar("") : objE.Int(1)
        parW.Byte(&HAA) : parW.Word(objE.Length) : parW.Bytes(objE.ToArray())
    End Sub
#End Region

#Region "Rows"
    ''' <summary>
    ''' COLMETADATA and ROW tokens for one result. Column names take the case they have in the SQL,
    ''' since PostgreSQL folds unquoted names to lower case.
    ''' </summary>
    Private Shared Function WriteRows(ByVal parW As TdsWriter, ByVal parReader As NpgsqlDataReader, ByVal parSql As String) As Integer
        Dim intCols As Integer = parReader.FieldCount
        Dim objRows As New List(Of Object())
        Do While parReader.Read()
            Dim objRow(intCols - 1) As Object
            parReader.GetValues(objRow)
            objRows.Add(objRow)
        Loop
        Dim intScale(intCols - 1) As Integer
        parW.Byte(&H81) : parW.Word(intCols)
        For intI As Integer = 0 To intCols - 1
            Dim objType As Type = parReader.GetFieldType(intI)
            parW.Int(0) : parW.Word(1)
            Select Case Type.GetTypeCode(objType)
                Case TypeCode.Int16, TypeCode.Int32 : parW.Bytes(&H26, 4)
                Case TypeCode.Int64 : parW.Bytes(&H26, 8)
                Case TypeCode.Boolean : parW.Bytes(&H68, 1)
                Case TypeCode.Single, TypeCode.Double : parW.Bytes(&H6D, 8)
                Case TypeCode.DateTime : parW.Bytes(&H6F, 8)
                Case TypeCode.Decimal
                    For Each objRow As Object() In objRows
                        If TypeOf objRow(intI) Is Decimal Then intScale(intI) = Math.Max(intScale(intI), CInt((Decimal.GetBits(CDec(objRow(intI)))(3) >> 16) And &HFF))
                    Next
                    parW.Bytes(&H6A, 17, 38, CByte(intScale(intI)))
                Case Else
                    parW.Byte(&HE7) : parW.Word(&HFFFF) : parW.Bytes(bytCollation)
            End Select
            Dim strName As String = parReader.GetName(intI)
            Dim objMatch As Match = Regex.Match(parSql, "\b" & Regex.Escape(strName) & "\b", RegexOptions.IgnoreCase)
            parW.BVarChar(If(objMatch.Success, objMatch.Value, strName))
        Next
        For Each objRow As Object() In objRows
            parW.Byte(&HD1)
            For intI As Integer = 0 To intCols - 1
                WriteValue(parW, parReader.GetFieldType(intI), objRow(intI), intScale(intI))
            Next
        Next
        Return objRows.Count
    End Function

    Private Shared Sub WriteValue(ByVal parW As TdsWriter, ByVal parType As Type, ByVal parValue As Object, ByVal parScale As Integer)
        Dim bolNull As Boolean = parValue Is Nothing OrElse parValue Is DBNull.Value
        Select Case Type.GetTypeCode(parType)
            Case TypeCode.Int16, TypeCode.Int32
                If bolNull Then parW.Byte(0) Else parW.Byte(4) : parW.Int(CInt(parValue))
            Case TypeCode.Int64
                If bolNull Then parW.Byte(0) Else parW.Byte(8) : parW.Long(CLng(parValue))
            Case TypeCode.Boolean
                If bolNull Then parW.Byte(0) Else parW.Byte(1) : parW.Byte(If(CBool(parValue), CByte(1), CByte(0)))
            Case TypeCode.Single, TypeCode.Double
                If bolNull Then parW.Byte(0) Else parW.Byte(8) : parW.Bytes(BitConverter.GetBytes(CDbl(parValue)))
            Case TypeCode.DateTime
                If bolNull Then
                    parW.Byte(0)
                Else
                    Dim dtmValue As DateTime = CDate(parValue)
                    parW.Byte(8) : parW.Int(CInt((dtmValue.Date - New DateTime(1900, 1, 1)).TotalDays))
                    parW.Int(CInt(Math.Round(dtmValue.TimeOfDay.TotalMilliseconds * 0.3)))
                End If
            Case TypeCode.Decimal
                If bolNull Then
                    parW.Byte(0)
                Else
                    Dim decValue As Decimal = CDec(parValue)
                    Dim objInt As BigInteger = New BigInteger(Math.Round(Math.Abs(decValue) * CDec(Math.Pow(10, parScale))))
                    Dim bytMag(15) As Byte
                    Dim bytRaw() As Byte = objInt.ToByteArray()
                    Array.Copy(bytRaw, bytMag, Math.Min(bytRaw.Length, 16))
                    parW.Byte(17) : parW.Byte(If(decValue < 0, CByte(0), CByte(1))) : parW.Bytes(bytMag)
                End If
            Case Else
                If bolNull Then
                    parW.Long(-1)
                Else
                    ' Types outside the cases above, such as byte arrays or GUIDs, go out as
                    ' nvarchar(max) text in invariant culture rather than in their SQL Server
                    ' types, so a client reading them gets strings.
                    Dim bytText() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(parValue, Globalization.CultureInfo.InvariantCulture))
                    parW.Long(bytText.Length)
                    If bytText.Length > 0 Then parW.Int(bytText.Length) : parW.Bytes(bytText)
                    parW.Int(0)
                End If
        End Select
    End Sub
#End Region

End Class

''' <summary>
''' Little-endian TDS output.
''' </summary>
Friend Class TdsWriter
    Private ReadOnly objMs As New MemoryStream

    Public Sub [Byte](ByVal parValue As Byte)
        objMs.WriteByte(parValue)
    End Sub

    Public Sub Bytes(ByVal ParamArray parValues() As Byte)
        objMs.Write(parValues, 0, parValues.Length)
    End Sub

    Public Sub Word(ByVal parValue As Integer)
        Bytes(CByte(parValue And &HFF), CByte((parValue >> 8) And &HFF))
    End Sub

    Public Sub Int(ByVal parValue As Integer)
        Bytes(BitConverter.GetBytes(parValue))
    End Sub

    Public Sub [Long](ByVal parValue As Long)
        Bytes(BitConverter.GetBytes(parValue))
    End Sub

    Public Sub BVarChar(ByVal parValue As String)
        [Byte](CByte(parValue.Length)) : Bytes(Encoding.Unicode.GetBytes(parValue))
    End Sub

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(objMs.Length)
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return objMs.ToArray()
    End Function
End Class

''' <summary>
''' Reads an RPC request's parameters in the types that SqlClient sends.
''' </summary>
Friend Class TdsReader
    Private ReadOnly bytData() As Byte
    Private intPos As Integer

    Public Sub New(ByVal parData() As Byte, ByVal parPos As Integer)
        bytData = parData : intPos = parPos
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return intPos >= bytData.Length
        End Get
    End Property

    Public Function [Byte]() As Byte
        intPos += 1
        Return bytData(intPos - 1)
    End Function

    Public Function Word() As Integer
        intPos += 2
        Return BitConverter.ToUInt16(bytData, intPos - 2)
    End Function

    Public Function Int() As Integer
        intPos += 4
        Return BitConverter.ToInt32(bytData, intPos - 4)
    End Function

    Public Function Take(ByVal parLen As Integer) As Byte()
        Dim bytOut(parLen - 1) As Byte
        Array.Copy(bytData, intPos, bytOut, 0, parLen)
        intPos += parLen
        Return bytOut
    End Function

    Public Function Chars(ByVal parCount As Integer) As String
        Return Encoding.Unicode.GetString(Take(parCount * 2))
    End Function

    ''' <summary>
    ''' TYPE_INFO and then the value; DBNull for NULL.
    ''' </summary>
    Public Function TypedValue() As Object
        Dim bytType As Byte = [Byte]()
        Select Case bytType
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                [Byte]()
                Dim intLen As Integer = [Byte]()
                If intLen = 0 Then Return DBNull.Value
                Dim bytVal() As Byte = Take(intLen)
                Select Case bytType
                    Case &H26
                        Select Case intLen
                            Case 1 : Return CInt(bytVal(0))
                            Case 2 : Return CInt(BitConverter.ToInt16(bytVal, 0))
                            Case 4 : Return BitConverter.ToInt32(bytVal, 0)
                            Case Else : Return BitConverter.ToInt64(bytVal, 0)
                        End Select
                    Case &H68 : Return bytVal(0) <> 0
                    Case &H6D : Return If(intLen = 4, CDbl(BitConverter.ToSingle(bytVal, 0)), BitConverter.ToDouble(bytVal, 0))
                    Case Else
                        Dim dtmDay As DateTime = New DateTime(1900, 1, 1)
                        If intLen = 4 Then Return dtmDay.AddDays(BitConverter.ToUInt16(bytVal, 0)).AddMinutes(BitConverter.ToUInt16(bytVal, 2))
                        Return dtmDay.AddDays(BitConverter.ToInt32(bytVal, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(bytVal, 4) / 0.3))
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                [Byte]() : [Byte]()
                Dim intScale As Integer = [Byte]()
                Dim intLen As Integer = [Byte]()
                If intLen = 0 Then Return DBNull.Value
                Dim bolPositive As Boolean = [Byte]() = 1
                Dim bytMag() As Byte = Take(intLen - 1)
                Dim decValue As Decimal = CDec(New BigInteger(bytMag.Concat(New Byte() {0}).ToArray())) / CDec(Math.Pow(10, intScale))
                Return If(bolPositive, decValue, -decValue)
            Case &HE7, &HA7, &HEF, &HAF ' NVARCHAR, VARCHAR, NCHAR, CHAR
                Dim intMax As Integer = Word()
                Take(5)
                Dim bolUnicode As Boolean = bytType = &HE7 OrElse bytType = &HEF
                If intMax = &HFFFF Then Return Plp(bolUnicode)
                Dim intLen As Integer = Word()
                If intLen = &HFFFF Then Return DBNull.Value
                Return DecodeText(Take(intLen), bolUnicode)
            Case &H63, &H23 ' NTEXT, TEXT
                Int() : Take(5)
                Dim intLen As Integer = Int()
                If intLen = -1 Then Return DBNull.Value
                Return DecodeText(Take(intLen), bytType = &H63)
            Case &H1F
                Return DBNull.Value
            Case Else
                Throw New NotSupportedException("TDS type 0x" & bytType.ToString("X2"))
        End Select
    End Function

    Private Function Plp(ByVal parUnicode As Boolean) As Object
        Dim lngTotal As Long = BitConverter.ToInt64(Take(8), 0)
        If lngTotal = -1 Then Return DBNull.Value
        Dim objMs As New MemoryStream
        Do
            Dim intChunk As Integer = Int()
            If intChunk = 0 Then Exit Do
            objMs.Write(Take(intChunk), 0, intChunk)
        Loop
        Return DecodeText(objMs.ToArray(), parUnicode)
    End Function

    Private Shared Function DecodeText(ByVal parBytes() As Byte, ByVal parUnicode As Boolean) As String
        If parUnicode Then Return Encoding.Unicode.GetString(parBytes)
        Return Encoding.Latin1.GetString(parBytes)
    End Function
End Class
