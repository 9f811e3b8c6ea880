' A stand-in for SQL Server, not SQL Server: it listens on 127.0.0.1 and answers the TDS 7.4 that
' SqlClient sends for this program (pre-login without encryption, login, SQL batches, RPC calls of
' sp_executesql, transaction manager requests) by handing every statement to a PostgreSQL
' database, each client on its own backend connection. Every result comes from PostgreSQL.
' Usage: SqlServer [port, 1433] [Npgsql connection string]
Module Program

    Private strPgConn As String

    Sub Main(ByVal args As String())
        Dim intPort As Integer = If(args.Length > 0, Integer.Parse(args(0)), 1433)
        strPgConn = If(args.Length > 1, args(1), "Host=127.0.0.1;Username=postgres;Database=act")

        ' The T-SQL that the given SQL uses and PostgreSQL lacks: IsNull(a, b), STR(n), string + string.
        Using objPg As New NpgsqlConnection(strPgConn)
            objPg.Open()
            Using objCmd As New NpgsqlCommand(
                "CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE($1, $2)';" &
                "CREATE OR REPLACE FUNCTION str(numeric) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT lpad(round($1)::text, 10)';" &
                "CREATE OR REPLACE FUNCTION tsql_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';" &
                "DO $$ BEGIN CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat); " &
                "EXCEPTION WHEN duplicate_function THEN NULL; END $$;", objPg)
                objCmd.ExecuteNonQuery()
            End Using
        End Using

        Dim objListener As New TcpListener(IPAddress.Loopback, intPort)
        objListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & intPort)
        Do
            Dim objClient As TcpClient = objListener.AcceptTcpClient()
            Dim objThread As New Thread(Sub() Call New Session(objClient, strPgConn).Run())
            objThread.IsBackground = True
            objThread.Start()
        Loop
    End Sub

End Module

''' <summary>
''' One client: its TCP stream, its PostgreSQL connection and the transaction open on it.
''' </summary>
Friend Class Session

    Private Const PacketSize As Integer = 4096
    Private ReadOnly objClient As TcpClient
    Private ReadOnly objPg As NpgsqlConnection
    Private objStream As NetworkStream
    Private objTrans As NpgsqlTransaction
    Private lngTransId As Long

    Public Sub New(ByVal parClient As TcpClient, ByVal parPgConn As String)
        objClient = parClient
        objPg = New NpgsqlConnection(parPgConn)
    End Sub

    Public Sub Run()
        Try
            objStream = objClient.GetStream()
            objPg.Open()
            Do
                Dim intType As Integer, intStatus As Integer
                Dim bytData() As Byte = ReadMessage(intType, intStatus)
                If bytData Is Nothing Then Exit Do

                ' A pooled connection taken up again: what it left open is rolled back.
                If (intStatus And &H8) <> 0 Then EndTrans(False)

                Dim objOut As New MemoryStream
                Dim w As New BinaryWriter(objOut)
                Select Case intType
                    Case &H12 : PreLogin(w)
                    Case &H10 : Login(w)
                    Case &H1 : Batch(w, bytData)
                    Case &H3 : Rpc(w, bytData)
                    Case &HE : TransactionRequest(w, bytData)
                    Case &H6 : WriteDone(w, &HFD, &H20, 0, 0)
                    Case Else : Throw New IOException("TDS packet type " & intType)
                End Select
                SendMessage(objOut.ToArray())
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex)
        Finally
            objPg.Dispose()
            objClient.Close()
        End Try
    End Sub

#Region "Requests"

    Private Sub PreLogin(ByVal w As BinaryWriter)
        ' VERSION, ENCRYPTION (not supported, so no TLS), INSTOPT and MARS, then the terminator.
        Dim bytData()() As Byte = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim intOffset As Integer = bytData.Length * 5 + 1
        For k As Integer = 0 To bytData.Length - 1
            w.Write(CByte(IIf(k = 3, 4, k)))
            w.Write(New Byte() {CByte(intOffset >> 8), CByte(intOffset And &HFF), 0, CByte(bytData(k).Length)})
            intOffset += bytData(k).Length
        Next
        w.Write(CByte(&HFF))
        For Each bytOption As Byte() In bytData
            w.Write(bytOption)
        Next
    End Sub

    ''' <summary>
    ''' The login record is never parsed, so any user name and password are accepted and the
    ''' requested database is ignored. SQL Server would reject a bad login and switch to the
    ''' database asked for. Here the database reported is the PostgreSQL one, and the packet size is
    ''' fixed instead of being taken from the client.
    ''' </summary>
    Private Sub Login(ByVal w As BinaryWriter)
        WriteLenToken(w, &HE3, Sub(b)
                                   b.Write(CByte(1)) : WriteBVarChar(b, objPg.Database) : WriteBVarChar(b, "master")
                               End Sub)
        WriteLenToken(w, &HE3, Sub(b)
                                   b.Write(CByte(7)) : b.Write(CByte(5)) : b.Write(Collation) : b.Write(CByte(0))
                               End Sub)
        WriteLenToken(w, &HE3, Sub(b)
                                   b.Write(CByte(4)) : WriteBVarChar(b, PacketSize.ToString()) : WriteBVarChar(b, PacketSize.ToString())
                               End Sub)
        WriteLenToken(w, &HAD, Sub(b)
                                   b.Write(CByte(1)) : b.Write(New Byte() {&H74, 0, 0, 4})
                                   WriteBVarChar(b, "SQL Server stand-in") : b.Write(New Byte() {15, 0, 7, 208})
                               End Sub)
        WriteDone(w, &HFD, 0, 0, 0)
    End Sub

    Private Sub Batch(ByVal w As BinaryWriter, ByVal bytData() As Byte)
        Dim intStart As Integer = BitConverter.ToInt32(bytData, 0)
        Execute(w, Encoding.Unicode.GetString(bytData, intStart, bytData.Length - intStart), New List(Of NpgsqlParameter), False)
    End Sub

    ''' <summary>
    ''' sp_executesql: the statement, the parameter declarations, then the named parameters.
    ''' </summary>
    Private Sub Rpc(ByVal w As BinaryWriter, ByVal bytData() As Byte)
        Dim r As New BinaryReader(New MemoryStream(bytData))
        Dim lstParams As New List(Of NpgsqlParameter)
        Dim strSql As String = Nothing
        Try
            r.BaseStream.Position = r.ReadInt32()
            Dim intNameLen As Integer = r.ReadUInt16()
            If intNameLen = &HFFFF Then
                If r.ReadUInt16() <> 10 Then Throw New NotSupportedException("only sp_executesql is served")
            ElseIf ReadChars(r, intNameLen).ToLowerInvariant() <> "sp_executesql" Then
                Throw New NotSupportedException("only sp_executesql is served")
            End If
            r.ReadUInt16()
            Dim intIndex As Integer = 0
            While r.BaseStream.Position < r.BaseStream.Length
                Dim strName As String = ReadChars(r, r.ReadByte())
                ' Each parameter's status flags are discarded, so a parameter marked for output is
                ' treated as input and gets no value back, where SQL Server would return the
                ' output value.
                r.ReadByte()
                Dim objValue As Object = ReadValue(r)
                If intIndex = 0 Then
                    strSql = CStr(objValue)
                ElseIf intIndex > 1 Then
                    Dim objParam As New NpgsqlParameter(strName.TrimStart("@"c), objValue)
                    ' A string goes untyped, so that PostgreSQL converts it as SQL Server would.
                    If TypeOf objValue Is String Then objParam.NpgsqlDbType = NpgsqlDbType.Unknown
                    lstParams.Add(objParam)
                End If
                intIndex += 1
            End While
        Catch ex As Exception When TypeOf ex Is NotSupportedException OrElse TypeOf ex Is EndOfStreamException
            WriteError(w, ex.Message, True)
            Return
        End Try
        Execute(w, strSql, lstParams, True)
    End Sub

    Private Sub TransactionRequest(ByVal w As BinaryWriter, ByVal bytData() As Byte)
        Dim intRequest As Integer = BitConverter.ToUInt16(bytData, BitConverter.ToInt32(bytData, 0))
        Select Case intRequest
            Case 5
                EndTrans(False)
                ' Only the request kind is read. An isolation level sent with the begin request is
                ' ignored, where SQL Server applies it, so the transaction runs at the PostgreSQL
                ' connection's default level.
                objTrans = objPg.BeginTransaction()
                lngTransId += 1
                WriteLenToken(w, &HE3, Sub(b)
                                           b.Write(CByte(8)) : b.Write(CByte(8)) : b.Write(lngTransId) : b.Write(CByte(0))
                                       End Sub)
            Case 7, 8
                Try
                    EndTrans(intRequest = 7)
                Catch ex As NpgsqlException
                    WriteError(w, MessageOf(ex), False)
                    Return
                End Try
                WriteLenToken(w, &HE3, Sub(b)
                                           b.Write(CByte(IIf(intRequest = 7, 9, 10))) : b.Write(CByte(0)) : b.Write(CByte(8)) : b.Write(lngTransId)
                                       End Sub)
            Case Else
                ' Requests other than begin, commit and rollback get an error here, where SQL
                ' Server also serves save points and distributed transactions.
                WriteError(w, "transaction request " & intRequest & " is not served", False)
                Return
        End Select
        WriteDone(w, &HFD, 0, 0, 0)
    End Sub

    Private Sub EndTrans(ByVal parCommit As Boolean)
        If objTrans Is Nothing Then Return
        Dim objEnding As NpgsqlTransaction = objTrans
        objTrans = Nothing
        If parCommit Then objEnding.Commit() Else objEnding.Rollback()
    End Sub

    ''' <summary>
    ''' Runs parSql on PostgreSQL and writes each result set, the rows affected, or the error.
    ''' </summary>
    Private Sub Execute(ByVal w As BinaryWriter, ByVal parSql As String, ByVal parParams As List(Of NpgsqlParameter), ByVal parRpc As Boolean)
        Dim bytDone As Byte = CByte(IIf(parRpc, &HFF, &HFD))
        Try
            Using objCmd As New NpgsqlCommand(parSql, objPg, objTrans)
                objCmd.Parameters.AddRange(parParams.ToArray())
                Using objReader As NpgsqlDataReader = objCmd.ExecuteReader()
                    Dim bolRows As Boolean = False
                    Do
                        If objReader.FieldCount > 0 Then
                            bolRows = True
                            WriteRows(w, objReader, bytDone)
                        End If
                    Loop While objReader.NextResult()
                    If Not bolRows Then
                        WriteDone(w, bytDone, CUShort(IIf(objReader.RecordsAffected >= 0, &H11, &H1)), 0, Math.Max(objReader.RecordsAffected, 0))
                    End If
                End Using
            End Using
        Catch ex As NpgsqlException
            WriteError(w, MessageOf(ex), parRpc)
            Return
        End Try
        If parRpc Then
            w.Write(CByte(&H79)) : w.Write(0)
            WriteDone(w, &HFE, 0, 0, 0)
        Else
            WriteDone(w, &HFD, 0, 0, 0)
        End If
    End Sub

#End Region

#Region "Tokens"

    Private Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}

    ''' <summary>
    ''' COLMETADATA, one ROW a row, and a DONE with the count: int and bigint as INTN, float and
    ''' decimal as FLTN, bool as BITN, everything else as nvarchar(max).
    ''' </summary>
    Private Sub WriteRows(ByVal w As BinaryWriter, ByVal objReader As NpgsqlDataReader, ByVal bytDone As Byte)
        Dim intCount As Integer = objReader.FieldCount
        Dim objTypes(intCount - 1) As Type
        w.Write(CByte(&H81)) : w.Write(CUShort(intCount))
        For k As Integer = 0 To intCount - 1
            objTypes(k) = objReader.GetFieldType(k)
            w.Write(0) : w.Write(CUShort(1))
            Select Case Type.GetTypeCode(objTypes(k))
                Case TypeCode.Int16, TypeCode.Int32 : w.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64 : w.Write(New Byte() {&H26, 8})
                ' Decimal columns go out as 8-byte floats, so the client reads a Double with about
                ' 15 significant digits, where SQL Server sends a decimal with its precision and
                ' scale.
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : w.Write(New Byte() {&H6D, 8})
                Case TypeCode.Boolean : w.Write(New Byte() {&H68, 1})
                Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(&HFFFF)) : w.Write(Collation)
            End Select
            WriteBVarChar(w, objReader.GetName(k))
        Next

        Dim lngRows As Long = 0
        While objReader.Read()
            w.Write(CByte(&HD1))
            For k As Integer = 0 To intCount - 1
                Dim objValue As Object = objReader.GetValue(k)
                Dim bolNull As Boolean = IsDBNull(objValue)
                Select Case Type.GetTypeCode(objTypes(k))
                    Case TypeCode.Int16, TypeCode.Int32
                        If bolNull Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(Convert.ToInt32(objValue))
                    Case TypeCode.Int64
                        If bolNull Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(Convert.ToInt64(objValue))
                    Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                        If bolNull Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(Convert.ToDouble(objValue))
                    Case TypeCode.Boolean
                        If bolNull Then w.Write(CByte(0)) Else w.Write(CByte(1)) : w.Write(CBool(objValue))
                    Case Else
                        If bolNull Then
                            w.Write(ULong.MaxValue)
                        Else
                            Dim bytText() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(objValue, Globalization.CultureInfo.InvariantCulture))
                            w.Write(CULng(bytText.Length))
                            If bytText.Length > 0 Then w.Write(bytText.Length) : w.Write(bytText)
                            w.Write(0)
                        End If
                End Select
            Next
            lngRows += 1
        End While
        WriteDone(w, bytDone, &H11, &HC1, lngRows)
    End Sub

    Private Sub WriteDone(ByVal w As BinaryWriter, ByVal bytToken As Byte, ByVal intStatus As UShort, ByVal intCurCmd As UShort, ByVal lngCount As Long)
        w.Write(bytToken) : w.Write(intStatus) : w.Write(intCurCmd) : w.Write(lngCount)
    End Sub

    ''' <summary>
    ''' An ERROR token (severity 16) and the DONE with its error bit, so that SqlClient throws.
    ''' </summary>
    Private Sub WriteError(ByVal w As BinaryWriter, ByVal parMsg As String, ByVal parRpc As Boolean)
        WriteLenToken(w, &HAA, Sub(b)
                                   ' Every PostgreSQL error is reported with number 50000, state 1
                                   ' and severity 16. Client code that branches on SQL Server
                                   ' error numbers, such as those for duplicate keys, therefore
                                   ' sees one number for every failure.
                                   b.Write(50000) : b.Write(CByte(1)) : b.Write(CByte(16))
                                   b.Write(CUShort(parMsg.Length)) : b.Write(Encoding.Unicode.GetBytes(parMsg))
                                   WriteBVarChar(b, "") : WriteBVarChar(b, "") : b.Write(1)
                               End Sub)
        WriteDone(w, CByte(IIf(parRpc, &HFE, &HFD)), 2, 0, 0)
    End Sub

    Private Shared Function MessageOf(ByVal ex As NpgsqlException) As String
        If TypeOf ex Is PostgresException Then Return CType(ex, PostgresException).MessageText
        Return ex.Message
    End Function

    Private Shared Sub WriteLenToken(ByVal w As BinaryWriter, ByVal bytToken As Byte, ByVal parBody As Action(Of BinaryWriter))
        Dim objBody As New MemoryStream
        parBody(New BinaryWriter(objBody))
        w.Write(bytToken) : w.Write(CUShort(objBody.Length)) : w.Write(objBody.ToArray())
    End Sub

    Private Shared Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal parText As String)
        w.Write(CByte(parText.Length)) : w.Write(Encoding.Unicode.GetBytes(parText))
    End Sub

    Private Shared Function ReadChars(ByVal r As BinaryReader, ByVal intChars As Integer) As String
        Return Encoding.Unicode.GetString(r.ReadBytes(intChars * 2))
    End Function

    ''' <summary>
    ''' One parameter value, after its TYPE_INFO: INTN, BITN, FLTN, DECIMALN/NUMERICN, nvarchar
    ''' (also nvarchar(max) in PLP form) and ntext; NULL as DBNull.
    ''' </summary>
    Private Shared Function ReadValue(ByVal r As BinaryReader) As Object
        Dim bytType As Byte = r.ReadByte()
        Select Case bytType
            Case &H26, &H68, &H6D
                r.ReadByte()
                Dim intLen As Integer = r.ReadByte()
                If intLen = 0 Then Return DBNull.Value
                If bytType = &H68 Then Return r.ReadByte() <> 0
                If bytType = &H6D Then Return If(intLen = 4, CDbl(r.ReadSingle()), r.ReadDouble())
                Select Case intLen
                    Case 1 : Return CInt(r.ReadByte())
                    Case 2 : Return CInt(r.ReadInt16())
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H6A, &H6C
                r.ReadBytes(2)
                Dim bytScale As Byte = r.ReadByte()
                Dim intLen As Integer = r.ReadByte()
                If intLen = 0 Then Return DBNull.Value
                Dim bolNegative As Boolean = r.ReadByte() = 0
                Dim bytMag(15) As Byte
                Array.Copy(r.ReadBytes(intLen - 1), bytMag, intLen - 1)
                Return New Decimal(BitConverter.ToInt32(bytMag, 0), BitConverter.ToInt32(bytMag, 4), BitConverter.ToInt32(bytMag, 8), bolNegative, bytScale)
            Case &HE7
                Dim intMax As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                If intMax = &HFFFF Then
                    If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim objText As New MemoryStream
                    Dim intChunk As Integer = r.ReadInt32()
                    While intChunk > 0
                        objText.Write(r.ReadBytes(intChunk))
                        intChunk = r.ReadInt32()
                    End While
                    Return Encoding.Unicode.GetString(objText.ToArray())
                End If
                Dim intLen As Integer = r.ReadUInt16()
                If intLen = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(intLen))
            Case &H63
                r.ReadBytes(9)
                Dim intLen As Integer = r.ReadInt32()
                If intLen = -1 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(intLen))
            Case Else
                ' Parameter types not handled above, such as datetime or varbinary, end in this
                ' error, where SQL Server accepts them.
                Throw New NotSupportedException("TDS type 0x" & bytType.ToString("X2") & " is not served")
        End Select
    End Function

#End Region

#Region "Packets"

    ''' <summary>
    ''' The payload of one client message, joined from its packets; Nothing when the client has gone.
    ''' </summary>
    Private Function ReadMessage(ByRef parType As Integer, ByRef parStatus As Integer) As Byte()
        Dim objData As New MemoryStream
        Dim bytHeader(7) As Byte
        Dim bolFirst As Boolean = True
        Do
            If Not ReadFull(bytHeader) Then Return Nothing
            If bolFirst Then parType = bytHeader(0) : parStatus = bytHeader(1) : bolFirst = False
            Dim bytBody((CInt(bytHeader(2)) << 8 Or bytHeader(3)) - 9) As Byte
            If Not ReadFull(bytBody) Then Return Nothing
            objData.Write(bytBody)
        Loop Until (bytHeader(1) And 1) = 1
        Return objData.ToArray()
    End Function

    Private Function ReadFull(ByVal bytBuffer() As Byte) As Boolean
        Dim intDone As Integer = 0
        While intDone < bytBuffer.Length
            Dim intRead As Integer = objStream.Read(bytBuffer, intDone, bytBuffer.Length - intDone)
            If intRead = 0 Then Return False
            intDone += intRead
        End While
        Return True
    End Function

    Private Sub SendMessage(ByVal bytData() As Byte)
        Dim intOffset As Integer = 0
        Dim bytId As Byte = 1
        Do
            Dim intLen As Integer = Math.Min(PacketSize - 8, bytData.Length - intOffset)
            Dim bolLast As Boolean = intOffset + intLen = bytData.Length
            objStream.Write(New Byte() {4, CByte(IIf(bolLast, 1, 0)), CByte((intLen + 8) >> 8), CByte((intLen + 8) And &HFF), 0, 0, bytId, 0})
            objStream.Write(bytData, intOffset, intLen)
            intOffset += intLen
            bytId = CByte((bytId + 1) And &HFF)
        Loop Until intOffset = bytData.Length
    End Sub

#End Region

End Class
