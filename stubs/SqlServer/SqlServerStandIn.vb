' Stand-in for SQL Server, which can't be had on this machine. It speaks enough TDS 7.4 on a
' loopback port for System.Data.SqlClient (PRELOGIN without encryption, LOGIN7, SQL batches and
' RPC requests) and hands every statement on to MariaDB through MySqlConnector. A batch that
' calls a procedure T-SQL style ("UspGetPendingRequest 1,50", "Proc @Name=value") and an RPC by
' procedure name become a CALL with the arguments placed by the procedure's own parameter
' names; other SQL goes on as it is, with its parameters.
' Usage: mono SqlServerStandIn.exe PORT "MariaDB connection string"
Module SqlServerStandIn
    Private strMariaDbConnection As String
    Private ReadOnly bytCollation() As Byte = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(ByVal args() As String)
        strMariaDbConnection = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        While True
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim thrdClient As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            thrdClient.Start()
        End While
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using tcp As TcpClient = client, stream As NetworkStream = client.GetStream(), db As New MySqlConnection(strMariaDbConnection)
                Dim bytType As Byte
                Dim bytMessage() As Byte = Nothing
                While ReadMessage(stream, bytType, bytMessage)
                    Dim response As New MemoryStream()
                    Dim w As New BinaryWriter(response)
                    Select Case bytType
                        Case &H12 ' PRELOGIN: version 15.0, encryption not supported, no instance, no MARS
                            w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 255, 15, 0, 7, 208, 0, 0, 2, 0, 0})
                        Case &H10 ' LOGIN7
                            Try
                                ' The LOGIN7 message is never read, so any login and password is
                                ' accepted and every client works as the MariaDB account of the
                                ' given connection string, where SQL Server checks the login.
                                db.Open()
                                WriteToken(w, &HE3, Sub(b)
                                                        b.Write(New Byte() {1, 7})
                                                        b.Write(Encoding.Unicode.GetBytes("backend"))
                                                        b.Write(CByte(0))
                                                    End Sub)
                                WriteToken(w, &HE3, Sub(b)
                                                        b.Write(New Byte() {7, 5})
                                                        b.Write(bytCollation)
                                                        b.Write(CByte(0))
                                                    End Sub)
                                WriteToken(w, &HAD, Sub(b)
                                                        b.Write(New Byte() {1, &H74, 0, 0, 4})
                                                        WriteBVarChar(b, "SQL Server stand-in")
                                                        b.Write(New Byte() {15, 0, 0, 0})
                                                    End Sub)
                                WriteDone(w, 0, 0)
                            Catch ex As Exception
                                WriteError(w, ex)
                            End Try
                        Case &H1 ' SQL batch, after its ALL_HEADERS
                            Dim intHeaders As Integer = BitConverter.ToInt32(bytMessage, 0)
                            Execute(db, w, Encoding.Unicode.GetString(bytMessage, intHeaders, bytMessage.Length - intHeaders), Nothing)
                        Case &H3
                            ExecuteRpc(db, w, New BinaryReader(New MemoryStream(bytMessage)))
                        Case Else ' attention and others: done
                            WriteDone(w, &H20, 0)
                    End Select
                    w.Flush()
                    Send(stream, response.ToArray())
                End While
            End Using
        Catch ex As IOException
            ' The client went away.
        End Try
    End Sub

    ''' <summary>Reads the packets of one message up to the one marked end of message.</summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef bytType As Byte, ByRef bytMessage() As Byte) As Boolean
        Dim message As New MemoryStream()
        Dim bytHeader(7) As Byte
        Do
            If Not ReadExactly(stream, bytHeader) Then Return False
            bytType = bytHeader(0)
            Dim bytPart(bytHeader(2) * 256 + bytHeader(3) - 9) As Byte
            If Not ReadExactly(stream, bytPart) Then Return False
            message.Write(bytPart, 0, bytPart.Length)
        Loop Until (bytHeader(1) And 1) = 1
        bytMessage = message.ToArray()
        Return True
    End Function

    Private Function ReadExactly(ByVal stream As Stream, ByVal bytBuffer() As Byte) As Boolean
        Dim intRead As Integer = 0
        While intRead < bytBuffer.Length
            Dim intCount As Integer = stream.Read(bytBuffer, intRead, bytBuffer.Length - intRead)
            If intCount = 0 Then Return False
            intRead += intCount
        End While
        Return True
    End Function

    ''' <summary>Sends a tabular response in packets of at most 4096 bytes.</summary>
    Private Sub Send(ByVal stream As Stream, ByVal bytData() As Byte)
        Dim intOffset As Integer = 0
        Dim intPacket As Integer = 1
        Do
            Dim intCount As Integer = Math.Min(4088, bytData.Length - intOffset)
            Dim blnLast As Boolean = intOffset + intCount = bytData.Length
            Dim bytHeader() As Byte = {4, If(blnLast, 1, 0), (intCount + 8) >> 8, (intCount + 8) And 255, 0, 0, intPacket And 255, 0}
            stream.Write(bytHeader, 0, 8)
            stream.Write(bytData, intOffset, intCount)
            intOffset += intCount
            intPacket += 1
            If blnLast Then Exit Do
        Loop
    End Sub

    ''' <summary>An RPC: sp_executesql runs its statement with the parameters after the first two; any other name is a procedure.</summary>
    Private Sub ExecuteRpc(ByVal db As MySqlConnection, ByVal w As BinaryWriter, ByVal r As BinaryReader)
        r.ReadBytes(r.ReadInt32() - 4)
        Dim intNameLength As Integer = r.ReadUInt16()
        Dim strProcedure As String = If(intNameLength = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(intNameLength * 2)))
        r.ReadUInt16()
        Dim args As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim strName As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            args.Add(New KeyValuePair(Of String, Object)(strName.TrimStart("@"c), ReadValue(r)))
        End While
        If strProcedure = "#10" OrElse strProcedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim cmd As New MySqlCommand(args(0).Value, db)
            For Each arg In args.Skip(2)
                cmd.Parameters.AddWithValue("@" & arg.Key, arg.Value)
            Next
            Run(cmd, w)
        Else
            Execute(db, w, strProcedure, args)
        End If
    End Sub

    ''' <summary>An RPC parameter value: integers and Unicode strings, as SqlClient sends them.</summary>
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        ' Only INTN integers and NVARCHAR or NCHAR strings are read; any other parameter type,
        ' such as a date or decimal, throws NotSupportedException, where SQL Server accepts it.
        Dim bytType As Byte = r.ReadByte()
        If bytType = &H26 Then
            r.ReadByte()
            Select Case r.ReadByte()
                Case 0 : Return DBNull.Value
                Case 1 : Return r.ReadByte()
                Case 2 : Return r.ReadInt16()
                Case 4 : Return r.ReadInt32()
                Case Else : Return r.ReadInt64()
            End Select
        ElseIf bytType = &HE7 OrElse bytType = &HEF Then
            Dim intMaxLength As Integer = r.ReadUInt16()
            r.ReadBytes(5)
            If intMaxLength <> &HFFFF Then
                Dim intLength As Integer = r.ReadUInt16()
                Return If(intLength = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(r.ReadBytes(intLength)))
            End If
            If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
            Dim text As New MemoryStream()
            Dim intChunk As Integer = r.ReadInt32()
            While intChunk > 0
                text.Write(r.ReadBytes(intChunk), 0, intChunk)
                intChunk = r.ReadInt32()
            End While
            Return Encoding.Unicode.GetString(text.ToArray())
        End If
        Throw New NotSupportedException("TDS type " & bytType & " is not handled by the stand-in")
    End Function

    ''' <summary>
    ''' Runs sql. When it names a procedure of the database (a batch such as "Proc 1,'a'" or
    ''' "Proc @Name=1", or an RPC with args), it becomes a CALL with every parameter in its
    ''' place, NULL where no argument is given.
    ''' </summary>
    Private Sub Execute(ByVal db As MySqlConnection, ByVal w As BinaryWriter, ByVal sql As String, ByVal args As List(Of KeyValuePair(Of String, Object)))
        ' Only a batch that begins with a procedure's name becomes a CALL; EXEC Proc and other
        ' T-SQL reach MariaDB unchanged, so syntax that MariaDB lacks fails where SQL Server would
        ' run it.
        Dim procCall As Match = Regex.Match(sql, "^\s*(\w+)(.*)$", RegexOptions.Singleline)
        Dim lookup As New MySqlCommand("SELECT p.PARAMETER_NAME FROM information_schema.ROUTINES r LEFT JOIN information_schema.PARAMETERS p ON p.SPECIFIC_SCHEMA = r.ROUTINE_SCHEMA AND p.SPECIFIC_NAME = r.ROUTINE_NAME WHERE r.ROUTINE_SCHEMA = DATABASE() AND r.ROUTINE_TYPE = 'PROCEDURE' AND r.ROUTINE_NAME = @name ORDER BY p.ORDINAL_POSITION", db)
        lookup.Parameters.AddWithValue("@name", procCall.Groups(1).Value)
        Dim strParameters As New List(Of String)
        Dim blnProcedure As Boolean = False
        Try
            Using reader = lookup.ExecuteReader()
                While reader.Read()
                    blnProcedure = True
                    If Not reader.IsDBNull(0) Then strParameters.Add(reader.GetString(0))
                End While
            End Using
        Catch ex As Exception
            WriteError(w, ex)
            Return
        End Try
        If Not blnProcedure Then
            Run(New MySqlCommand(sql, db), w)
            Return
        End If
        If args Is Nothing Then
            args = New List(Of KeyValuePair(Of String, Object))
            For Each arg As Match In Regex.Matches(procCall.Groups(2).Value, "\s*(?:@(\w+)\s*=\s*)?('(?:[^']|'')*'|[^,]*?)\s*(?:,|$)")
                Dim strValue As String = arg.Groups(2).Value
                If strValue = "" AndAlso arg.Groups(1).Value = "" Then Continue For
                args.Add(New KeyValuePair(Of String, Object)(arg.Groups(1).Value, If(strValue.StartsWith("'"), strValue.Substring(1, strValue.Length - 2).Replace("''", "'"), If(strValue.Equals("NULL", StringComparison.OrdinalIgnoreCase), DBNull.Value, strValue))))
            Next
        End If
        ' Every parameter starts as NULL, so an omitted argument runs as NULL, where SQL Server
        ' would use the parameter's default or raise an error if it has none.
        Dim cmd As New MySqlCommand("CALL " & procCall.Groups(1).Value & "(" & String.Join(",", strParameters.Select(Function(p, i) "@p" & i)) & ")", db)
        For i As Integer = 0 To strParameters.Count - 1
            cmd.Parameters.AddWithValue("@p" & i, DBNull.Value)
        Next
        For i As Integer = 0 To args.Count - 1
            Dim strKey As String = args(i).Key
            Dim intIndex As Integer = If(strKey = "", i, strParameters.FindIndex(Function(p) p.Equals(strKey, StringComparison.OrdinalIgnoreCase)))
            If intIndex < 0 OrElse intIndex >= strParameters.Count Then
                WriteError(w, New ArgumentException(procCall.Groups(1).Value & " has no parameter " & If(strKey = "", "#" & (i + 1), strKey)))
                Return
            End If
            cmd.Parameters(intIndex).Value = args(i).Value
        Next
        Run(cmd, w)
    End Sub

    ''' <summary>Sends every result set: integers as INTN, the rest as NVARCHAR(MAX) text.</summary>
    Private Sub Run(ByVal cmd As MySqlCommand, ByVal w As BinaryWriter)
        Try
            Using reader As MySqlDataReader = cmd.ExecuteReader()
                Do
                    If reader.FieldCount = 0 Then Continue Do
                    Dim intSizes(reader.FieldCount - 1) As Integer
                    w.Write(CByte(&H81))
                    w.Write(CUShort(reader.FieldCount))
                    For i As Integer = 0 To reader.FieldCount - 1
                        ' Columns of any non-integer type, such as dates and decimals, reach the
                        ' client as NVARCHAR(MAX) text in the invariant culture, where SQL Server
                        ' sends them typed.
                        Select Case Type.GetTypeCode(reader.GetFieldType(i))
                            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : intSizes(i) = 4
                            Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : intSizes(i) = 8
                        End Select
                        w.Write(0UI)
                        w.Write(CUShort(1))
                        If intSizes(i) > 0 Then
                            w.Write(New Byte() {&H26, intSizes(i)})
                        Else
                            w.Write(New Byte() {&HE7, &HFF, &HFF})
                            w.Write(bytCollation)
                        End If
                        WriteBVarChar(w, reader.GetName(i))
                    Next
                    Dim lngRows As Long = 0
                    While reader.Read()
                        w.Write(CByte(&HD1))
                        For i As Integer = 0 To reader.FieldCount - 1
                            If reader.IsDBNull(i) Then
                                If intSizes(i) > 0 Then w.Write(CByte(0)) Else w.Write(ULong.MaxValue)
                            ElseIf intSizes(i) = 4 Then
                                w.Write(CByte(4)) : w.Write(Convert.ToInt32(reader.GetValue(i)))
                            ElseIf intSizes(i) = 8 Then
                                w.Write(CByte(8)) : w.Write(Convert.ToInt64(reader.GetValue(i)))
                            Else
                                Dim bytText() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture))
                                w.Write(CULng(bytText.Length))
                                If bytText.Length > 0 Then w.Write(bytText.Length) : w.Write(bytText)
                                w.Write(0)
                            End If
                        Next
                        lngRows += 1
                    End While
                    WriteDone(w, &H11, lngRows)
                Loop While reader.NextResult()
                WriteDone(w, &H10, Math.Max(reader.RecordsAffected, 0))
            End Using
        Catch ex As Exception
            WriteError(w, ex)
        End Try
    End Sub

    ''' <summary>An ERROR token (severity 16) and a DONE marked as failed, so SqlClient throws SqlException.</summary>
    Private Sub WriteError(ByVal w As BinaryWriter, ByVal ex As Exception)
        ' Error numbers are MariaDB's own, or 50000 for other exceptions, and the severity is
        ' always 16, so they differ from the numbers SQL Server raises.
        Dim intNumber As Integer = If(TypeOf ex Is MySqlException, CType(ex, MySqlException).Number, 50000)
        WriteToken(w, &HAA, Sub(b)
                                b.Write(intNumber)
                                b.Write(New Byte() {1, 16})
                                b.Write(CUShort(ex.Message.Length))
                                b.Write(Encoding.Unicode.GetBytes(ex.Message))
                                WriteBVarChar(b, "SqlServerStandIn")
                                WriteBVarChar(b, "")
                                b.Write(0)
                            End Sub)
        WriteDone(w, 2, 0)
    End Sub

    Private Sub WriteToken(ByVal w As BinaryWriter, ByVal bytToken As Byte, ByVal fill As Action(Of BinaryWriter))
        Dim body As New MemoryStream()
        Dim b As New BinaryWriter(body)
        fill(b)
        b.Flush()
        w.Write(bytToken)
        w.Write(CUShort(body.Length))
        w.Write(body.ToArray())
    End Sub

    Private Sub WriteDone(ByVal w As BinaryWriter, ByVal intStatus As Integer, ByVal lngRows As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(intStatus))
        w.Write(CUShort(0))
        w.Write(lngRows)
    End Sub

    Private Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal strText As String)
        w.Write(CByte(strText.Length))
        w.Write(Encoding.Unicode.GetBytes(strText))
    End Sub
End Module
