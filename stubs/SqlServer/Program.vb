' Stand-in for SQL Server, for machines where SQL Server can't be had (development and CI).
' It listens on 127.0.0.1 and speaks the part of TDS 7.4 that System.Data.SqlClient uses here;
' the SQL runs on PostgreSQL. What T-SQL has and PostgreSQL lacks is created in the database at
' start (GETDATE, ISNULL, + between strings, the DATETIME type) or rewritten in the text
' (CONVERT(VARCHAR(n), x, 103), IDENTITY(1,1)).
' Usage: SqlServer <port> <PostgreSQL connection string> [file.sql ...]
' At start it drops and recreates the PostgreSQL database, then runs each file in turn.
Module Program

    Sub Main(args As String())
        PrepareDatabase(args(1), args.Skip(2))
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim session As New Session(listener.AcceptTcpClient(), args(1))
            Dim thread As New Threading.Thread(AddressOf session.Serve) With {.IsBackground = True}
            thread.Start()
        Loop
    End Sub

    Private Sub PrepareDatabase(connectionString As String, files As IEnumerable(Of String))
        Dim database = New NpgsqlConnectionStringBuilder(connectionString).Database
        Dim admin As New NpgsqlConnectionStringBuilder(connectionString) With {.Database = "postgres"}
        Using cnn As New NpgsqlConnection(admin.ConnectionString)
            cnn.Open()
            Run(cnn, "DROP DATABASE IF EXISTS " & database & " WITH (FORCE)")
            Run(cnn, "CREATE DATABASE " & database)
            ' Dates in text read day first, as es-PY writes them ('15/12/2026').
            Run(cnn, "ALTER DATABASE " & database & " SET DateStyle = 'ISO, DMY'")
        End Using
        Using cnn As New NpgsqlConnection(connectionString)
            cnn.Open()
            Run(cnn, "CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp(3)';" &
                "CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql AS 'SELECT coalesce($1, $2)';" &
                "CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);" &
                "CREATE DOMAIN datetime AS timestamp(3)")
            For Each file In files
                Run(cnn, Translate(IO.File.ReadAllText(file)))
            Next
        End Using
    End Sub

    Private Sub Run(cnn As NpgsqlConnection, sql As String)
        Using cmd As New NpgsqlCommand(sql, cnn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Function Translate(sql As String) As String
        ' Only these two forms are rewritten: any other CONVERT style, a nested argument, or
        ' another IDENTITY seed or step reaches PostgreSQL unchanged.
        sql = Regex.Replace(sql, "CONVERT\s*\(\s*VARCHAR\s*\(\s*\d+\s*\)\s*,\s*([^,()]+?)\s*,\s*103\s*\)",
                            "to_char($1, 'DD/MM/YYYY')", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "IDENTITY\s*\(\s*1\s*,\s*1\s*\)", "GENERATED ALWAYS AS IDENTITY", RegexOptions.IgnoreCase)
    End Function

End Module

''' <summary>One client connection, with its own PostgreSQL connection.</summary>
Class Session
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, 0, &H34}
    Private Const PacketSize As Integer = 4096
    Private ReadOnly client As TcpClient
    Private ReadOnly pg As NpgsqlConnection
    Private transaction As NpgsqlTransaction
    Private descriptor As Long
    Private ReadOnly answer As New MemoryStream
    Private ReadOnly w As New BinaryWriter(answer)

    Sub New(client As TcpClient, connectionString As String)
        Me.client = client
        pg = New NpgsqlConnection(connectionString)
    End Sub

    Sub Serve()
        Try
            pg.Open()
            Dim stream = client.GetStream()
            Do
                Dim type, status As Integer
                Dim data = ReadMessage(stream, type, status)
                ' The reset-connection bit: a pooled connection is reused, so a transaction left
                ' open by its last user is rolled back.
                If (status And &H8) <> 0 AndAlso transaction IsNot Nothing Then
                    ' SQL Server's reset also drops temporary tables, SET options and the
                    ' session's other state; here nothing but the open transaction is undone.
                    transaction.Rollback()
                    transaction = Nothing
                End If
                Select Case type
                    Case 18 : PreLogin()
                    Case 16 : Login()
                    Case 1 : Batch(data)
                    Case 3 : Rpc(data)
                    Case 14 : TransactionRequest(data)
                    Case 6 : Done(&HFD, &H20, 0)
                    Case Else : Throw New NotSupportedException("TDS packet type " & type)
                End Select
                Send(stream)
            Loop
        Catch ex As EndOfStreamException
        Catch ex As Exception
            Console.WriteLine(ex)
        Finally
            pg.Dispose()
            client.Close()
        End Try
    End Sub

    ''' <summary>Reads the packets of one request and returns their payloads joined.</summary>
    Private Function ReadMessage(stream As Stream, ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        stream.ReadExactly(header)
        type = header(0)
        status = header(1)
        Do
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
            If (header(1) And 1) = 1 Then Return message.ToArray()
            stream.ReadExactly(header)
        Loop
    End Function

    ''' <summary>Sends the answer written so far, split into packets.</summary>
    Private Sub Send(stream As Stream)
        Dim data = answer.ToArray()
        answer.SetLength(0)
        Dim offset = 0, id = 1
        Do
            Dim size = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, id And 255, 0}, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            id += 1
        Loop Until offset = data.Length
    End Sub

    Private Sub PreLogin()
        ' Options VERSION, ENCRYPTION, INSTOPT and MARS, then their data. ENCRYPTION 2 (not
        ' supported) keeps the client from starting TLS.
        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                            15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub Login()
        ' Unlike SQL Server, the login record is never read, so any user name and password are
        ' accepted and the client always lands in the PostgreSQL database of the connection
        ' string, whatever database it asked for.
        EnvChange(1, BVarChar(pg.Database), BVarChar("master"))
        EnvChange(7, {CByte(5)}.Concat(Collation).ToArray(), {0})
        EnvChange(4, BVarChar(PacketSize.ToString()), BVarChar(PacketSize.ToString()))
        Dim name = BVarChar("SqlServer stand-in")
        ' LOGINACK: interface T-SQL, TDS 7.4, program name and version
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + name.Length + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        w.Write(name)
        w.Write(New Byte() {15, 0, 7, &HD0})
        Done(&HFD, 0, 0)
    End Sub

    Private Sub Batch(data As Byte())
        Dim headers = BitConverter.ToInt32(data, 0)
        Execute(Encoding.Unicode.GetString(data, headers, data.Length - headers), New List(Of NpgsqlParameter), False)
    End Sub

    ''' <summary>sp_executesql: the statement, the declarations, then the values.</summary>
    Private Sub Rpc(data As Byte())
        Dim r As New BinaryReader(New MemoryStream(data))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLength = r.ReadUInt16()
        ' The procedure name or id is skipped unread, so every RPC runs as sp_executesql, even a
        ' call that SQL Server would send to another procedure.
        r.ReadBytes(If(nameLength = &HFFFF, 2, nameLength * 2))
        r.ReadUInt16()
        Dim names As New List(Of String), values As New List(Of Object)
        While r.BaseStream.Position < data.Length
            names.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)))
            r.ReadByte()
            values.Add(ReadValue(r))
        End While
        Dim parameters As New List(Of NpgsqlParameter)
        ' The declarations in values(1) are never used: SQL Server would check and convert each
        ' value to its declared type, while here strings and nulls go untyped and other values
        ' keep the .NET type that ReadValue gave them.
        For i = 2 To values.Count - 1
            Dim parameter As New NpgsqlParameter(names(i), values(i))
            ' Strings and nulls go untyped, so that PostgreSQL converts them to the type of the
            ' column or value they meet, as SQL Server converts an nvarchar.
            If TypeOf values(i) Is String OrElse values(i) Is DBNull.Value Then parameter.NpgsqlDbType = NpgsqlDbType.Unknown
            parameters.Add(parameter)
        Next
        Execute(values(0), parameters, True)
    End Sub

    ''' <summary>A parameter's TYPE_INFO and value, for the types that AddWithValue gives.</summary>
    Private Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &HE7, &HEF, &HA7, &HAF
                Dim max = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bytes As New MemoryStream
                If max = &HFFFF Then
                    If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                    Dim chunk = r.ReadInt32()
                    While chunk > 0
                        bytes.Write(r.ReadBytes(chunk))
                        chunk = r.ReadInt32()
                    End While
                Else
                    Dim length = r.ReadUInt16()
                    If length = &HFFFF Then Return DBNull.Value
                    bytes.Write(r.ReadBytes(length))
                End If
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.Latin1).GetString(bytes.ToArray())
            Case &H26, &H68, &H6D, &H6F, &H6A, &H6C
                r.ReadByte()
                Dim scale = If(type = &H6A OrElse type = &H6C, r.ReadBytes(2)(1), 0)
                Dim v = r.ReadBytes(r.ReadByte())
                If v.Length = 0 Then Return DBNull.Value
                Select Case type
                    Case &H26 : Return If(v.Length = 1, CLng(v(0)), CLng(New BigInteger(v)))
                    Case &H68 : Return v(0) <> 0
                    Case &H6D : Return If(v.Length = 4, CDbl(BitConverter.ToSingle(v)), BitConverter.ToDouble(v))
                    Case &H6F
                        If v.Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(BitConverter.ToUInt32(v, 4) / 0.3)
                    Case Else
                        Dim digits As New BigInteger(v.Skip(1).Concat({CByte(0)}).ToArray())
                        Dim value = Decimal.Parse(digits.ToString() & "E-" & scale, NumberStyles.Float, CultureInfo.InvariantCulture)
                        Return If(v(0) = 0, -value, value)
                End Select
        End Select
        Throw New NotSupportedException("TDS parameter type " & type)
    End Function

    Private Sub Execute(sql As String, parameters As List(Of NpgsqlParameter), rpc As Boolean)
        Dim doneToken As Byte = If(rpc, &HFF, &HFD)
        Try
            ' When a statement fails inside a transaction, PostgreSQL refuses every further
            ' statement until the rollback, whereas SQL Server lets the transaction go on after
            ' most errors of class 16.
            Using cmd As New NpgsqlCommand(Program.Translate(sql), pg, transaction)
                cmd.Parameters.AddRange(parameters.ToArray())
                Using reader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then WriteRows(reader, doneToken)
                    Loop While reader.NextResult()
                    Dim count = reader.RecordsAffected
                    Done(doneToken, If(rpc, 1, 0) Or If(count >= 0, &H10, 0), Math.Max(count, 0))
                End Using
            End Using
        Catch ex As Exception
            ' An ERROR token of class 16 and DONE with its error bit: SqlClient raises SqlException.
            Dim message = If(TryCast(ex, PostgresException)?.MessageText, ex.Message)
            w.Write(CByte(&HAA))
            w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + 1 + 4))
            ' Every failure gets message number 50000, state 1 and class 16, whatever the
            ' PostgreSQL error, so SqlException.Number never carries the number SQL Server would
            ' give for the same fault.
            w.Write(50000)
            w.Write(New Byte() {1, 16})
            w.Write(CUShort(message.Length))
            w.Write(Encoding.Unicode.GetBytes(message))
            w.Write(New Byte() {0, 0})
            w.Write(1)
            Done(doneToken, If(rpc, 3, 2), 0)
        End Try
        If rpc Then
            w.Write(CByte(&H79))
            w.Write(0)
            Done(&HFE, 0, 0)
        End If
    End Sub

    ''' <summary>COLMETADATA, a ROW a row and DONE with the row count.</summary>
    Private Sub WriteRows(reader As NpgsqlDataReader, doneToken As Byte)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        Dim kinds(reader.FieldCount - 1) As TypeCode, scales(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i = 0 To reader.FieldCount - 1
            Dim column = i
            kinds(i) = Type.GetTypeCode(reader.GetFieldType(i))
            w.Write(0)
            w.Write(CUShort(1))
            Select Case kinds(i)
                Case TypeCode.Int16 : w.Write(New Byte() {&H26, 2})
                Case TypeCode.Int32 : w.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64 : w.Write(New Byte() {&H26, 8})
                Case TypeCode.Boolean : w.Write(New Byte() {&H68, 1})
                Case TypeCode.Single, TypeCode.Double : w.Write(New Byte() {&H6D, 8})
                Case TypeCode.DateTime : w.Write(New Byte() {&H6F, 8})
                Case TypeCode.Decimal
                    ' numeric(38, s), with s the largest scale among the values
                    scales(i) = rows.Select(Function(row) If(row(column) Is DBNull.Value, 0, (Decimal.GetBits(row(column))(3) >> 16) And 255)).DefaultIfEmpty(0).Max()
                    w.Write(New Byte() {&H6C, 17, 38, scales(i)})
                Case Else
                    kinds(i) = TypeCode.String
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(8000))
                    w.Write(Collation)
            End Select
            w.Write(BVarChar(reader.GetName(i)))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                WriteValue(row(i), kinds(i), scales(i))
            Next
        Next
        Done(doneToken, &H11, rows.Count)
    End Sub

    Private Sub WriteValue(value As Object, kind As TypeCode, scale As Byte)
        If value Is DBNull.Value Then
            If kind = TypeCode.String Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case kind
            Case TypeCode.Int16 : w.Write(CByte(2)) : w.Write(CShort(value))
            Case TypeCode.Int32 : w.Write(CByte(4)) : w.Write(CInt(value))
            Case TypeCode.Int64 : w.Write(CByte(8)) : w.Write(CLng(value))
            Case TypeCode.Boolean : w.Write(CByte(1)) : w.Write(CBool(value))
            Case TypeCode.Single, TypeCode.Double : w.Write(CByte(8)) : w.Write(CDbl(value))
            Case TypeCode.DateTime
                ' days since 1900-01-01, then 1/300 seconds since midnight
                Dim d As DateTime = value
                w.Write(CByte(8))
                w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                w.Write(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case TypeCode.Decimal
                Dim d As Decimal = value
                Dim digits(15) As Byte
                BigInteger.Parse(Math.Abs(d).ToString("F" & scale, CultureInfo.InvariantCulture).Replace(".", "")).ToByteArray().CopyTo(digits, 0)
                w.Write(New Byte() {17, If(d < 0, 0, 1)})
                w.Write(digits)
            Case Else
                Dim text = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                w.Write(CUShort(text.Length))
                w.Write(text)
        End Select
    End Sub

    ''' <summary>Begin, commit and rollback, answered with ENVCHANGE 8, 9 or 10.</summary>
    Private Sub TransactionRequest(data As Byte())
        ' The isolation level and transaction name in the request are not read, so each
        ' transaction runs at PostgreSQL's default level rather than the one SqlClient asked for.
        Dim request = BitConverter.ToUInt16(data, BitConverter.ToInt32(data, 0))
        Select Case request
            Case 5
                transaction = pg.BeginTransaction()
                descriptor += 1
                EnvChange(8, DescriptorBytes(), {0})
            Case 7, 8
                If request = 7 Then transaction.Commit() Else transaction.Rollback()
                transaction = Nothing
                EnvChange(If(request = 7, 9, 10), {0}, DescriptorBytes())
            Case Else
                Throw New NotSupportedException("transaction request " & request)
        End Select
        Done(&HFD, 0, 0)
    End Sub

    ''' <summary>The current transaction's descriptor as B_VARBYTE.</summary>
    Private Function DescriptorBytes() As Byte()
        Return {CByte(8)}.Concat(BitConverter.GetBytes(descriptor)).ToArray()
    End Function

    Private Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(newValue)
        w.Write(oldValue)
    End Sub

    Private Sub Done(token As Byte, status As Integer, count As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Private Shared Function BVarChar(text As String) As Byte()
        Return {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

End Class
