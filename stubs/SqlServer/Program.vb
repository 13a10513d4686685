' Stand-in for SQL Server: a TDS listener on 127.0.0.1 that speaks just what Mono's System.Data.SqlClient sends here
' (PRELOGIN, LOGIN7 and SQL batches) and runs each batch on PostgreSQL through Npgsql, answering with the real rows,
' row counts and errors. "execute NAME ARGS" runs as "select * from NAME(ARGS)"; any other text goes through as it is.
' Settings: SQLSERVER_PORT (default 1433) and POSTGRES, the Npgsql connection string of the stand-in database.
Module Program
    Private ReadOnly Postgres As String = If(Environment.GetEnvironmentVariable("POSTGRES"), "Host=127.0.0.1;Username=nomina;Password=nomina;Database=nomina")
    Private ReadOnly Execute As New Regex("^\s*exec(?:ute)?\s+([\w.]+)\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433")))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using stream = client.GetStream(), db As New NpgsqlConnection(Postgres)
            db.Open()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION, and ENCRYPTION not supported
                            Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: LOGINACK and DONE
                            Send(stream, Tokens(Sub(w)
                                                    w.Write(CByte(&HAD)) : w.Write(CUShort(10 + 2 * "SqlServer".Length))
                                                    w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
                                                    WriteBVarchar(w, "SqlServer") : w.Write(New Byte() {15, 0, 0, 0})
                                                    WriteDone(w, 0, 0)
                                                End Sub))
                        Case &H1 ' SQL batch: ALL_HEADERS, then the text in UTF-16LE
                            Dim skip = BitConverter.ToInt32(message, 0)
                            Send(stream, RunBatch(db, Encoding.Unicode.GetString(message, skip, message.Length - skip)))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' Reads the packets of one message and returns their payloads joined.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    ' Sends a reply as tabular-result packets of at most 4096 bytes.
    Private Sub Send(stream As Stream, data As Byte())
        Dim offset = 0, packet As Byte = 1
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim last = offset + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, packet, 0})
            stream.Write(data, offset, size)
            offset += size : packet = CByte((packet + 1) And 255)
            If last Then Exit Do
        Loop
    End Sub

    Private Function Tokens(write As Action(Of BinaryWriter)) As Byte()
        Dim buffer As New MemoryStream
        write(New BinaryWriter(buffer))
        Return buffer.ToArray()
    End Function

    Private Function RunBatch(db As NpgsqlConnection, text As String) As Byte()
        Try
            Return Tokens(Sub(w)
                              Using command As New NpgsqlCommand(Execute.Replace(text, "select * from $1($2)"), db), reader = command.ExecuteReader()
                                  Dim rows = 0L
                                  If reader.FieldCount = 0 Then
                                      rows = reader.RecordsAffected
                                  Else
                                      Dim types = WriteColumns(w, reader)
                                      While reader.Read()
                                          w.Write(CByte(&HD1))
                                          For i = 0 To types.Length - 1
                                              WriteValue(w, types(i), reader.GetValue(i))
                                          Next
                                          rows += 1
                                      End While
                                  End If
                                  WriteDone(w, &H10, rows)
                              End Using
                          End Sub)
        Catch ex As PostgresException
            Return Tokens(Sub(w)
                              ' ERROR: number, state, class 16, the message, no server or procedure name, line 0
                              w.Write(CByte(&HAA)) : w.Write(CUShort(14 + 2 * ex.MessageText.Length))
                              w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
                              w.Write(CUShort(ex.MessageText.Length)) : w.Write(Encoding.Unicode.GetBytes(ex.MessageText))
                              w.Write(CByte(0)) : w.Write(CByte(0)) : w.Write(0)
                              WriteDone(w, 2, 0)
                          End Sub)
        End Try
    End Function

    ' COLMETADATA: integers as INTN, other numbers as FLTN, dates as DATETIMN, booleans as BITN, the rest as NVARCHAR.
    ' Here &H27 marks an 8-byte INTN; on the wire it is INTN (&H26) of size 8.
    Private Function WriteColumns(w As BinaryWriter, reader As NpgsqlDataReader) As Byte()
        Dim types(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81)) : w.Write(CUShort(types.Length))
        For i = 0 To types.Length - 1
            Select Case Type.GetTypeCode(reader.GetFieldType(i))
                Case TypeCode.Int16, TypeCode.Int32 : types(i) = &H26
                Case TypeCode.Int64 : types(i) = &H27
                Case TypeCode.Decimal, TypeCode.Double, TypeCode.Single : types(i) = &H6D
                Case TypeCode.DateTime : types(i) = &H6F
                Case TypeCode.Boolean : types(i) = &H68
                Case Else : types(i) = &HE7
            End Select
            w.Write(0) : w.Write(CUShort(1)) ' user type, nullable
            If types(i) = &HE7 Then
                w.Write(types(i)) : w.Write(CUShort(8000)) : w.Write(New Byte() {9, 4, &HD0, 0, &H34})
            Else
                w.Write(If(types(i) = &H27, CByte(&H26), types(i))) : w.Write(Size(types(i)))
            End If
            WriteBVarchar(w, reader.GetName(i))
        Next
        Return types
    End Function

    Private Function Size(type As Byte) As Byte
        Select Case type
            Case &H26 : Return 4
            Case &H68 : Return 1
            Case Else : Return 8
        End Select
    End Function

    Private Sub WriteValue(w As BinaryWriter, type As Byte, value As Object)
        If type = &HE7 Then
            If value Is DBNull.Value Then w.Write(UShort.MaxValue) : Return
            Dim text = Encoding.Unicode.GetBytes(value.ToString())
            w.Write(CUShort(text.Length)) : w.Write(text)
            Return
        End If
        If value Is DBNull.Value Then w.Write(CByte(0)) : Return
        w.Write(Size(type))
        Select Case type
            Case &H26 : w.Write(CInt(value))
            Case &H27 : w.Write(CLng(value))
            Case &H6D : w.Write(CDbl(value))
            Case &H68 : w.Write(CBool(value))
            Case &H6F ' days since 1900-01-01, then 1/300 seconds since midnight
                Dim d = CDate(value)
                w.Write(CInt((d.Date - #1/1/1900#).TotalDays)) : w.Write(CUInt(d.TimeOfDay.Ticks * 3 \ 100000))
        End Select
    End Sub

    Private Sub WriteBVarchar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ' DONE: status (0x10 count valid, 0x02 error), current command, row count
    Private Sub WriteDone(w As BinaryWriter, status As UShort, rows As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CUShort(0)) : w.Write(rows)
    End Sub
End Module
