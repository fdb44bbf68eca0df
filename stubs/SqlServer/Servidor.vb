' SQL Server stand-in, not the real server: a small TDS 7.4 front end on 127.0.0.1 (port 1433, or the
' SQLSTUB_PORT setting) that hands every statement to a real PostgreSQL (SQLSTUB_PG, an Npgsql connection
' string without a database) and sends back what PostgreSQL computed, every column as NVARCHAR text.
' It translates only the T-SQL that this project sends (see Traducir). stubs/SqlServer/start runs it.
Module modServidor
    Dim strPg As String

    Sub Main()
        Dim intPuerto As Integer = CInt(If(Environment.GetEnvironmentVariable("SQLSTUB_PORT"), "1433"))
        strPg = If(Environment.GetEnvironmentVariable("SQLSTUB_PG"), "Host=127.0.0.1;Port=54330;Username=postgres")
        Dim lisTds As New TcpListener(IPAddress.Loopback, intPuerto)
        lisTds.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & intPuerto)
        Do
            Dim hilCliente As New Thread(AddressOf Atender)
            hilCliente.IsBackground = True
            hilCliente.Start(lisTds.AcceptTcpClient())
        Loop
    End Sub

    ''' <summary>
    ''' Serves one client connection with one PostgreSQL connection, to the database that the login names.
    ''' </summary>
    Private Sub Atender(ByVal objCliente As Object)
        Dim tcpCliente As TcpClient = objCliente
        Dim cnnPg As NpgsqlConnection = Nothing
        Try
            Dim stmRed As NetworkStream = tcpCliente.GetStream()
            Do
                Dim bytTipo As Byte
                Dim bytDatos As Byte() = Leer_Mensaje(stmRed, bytTipo)
                Dim stmResp As New MemoryStream
                Dim bwrResp As New BinaryWriter(stmResp)
                Select Case bytTipo
                    Case &H12
                        bwrResp.Write(New Byte() {0, 0, &H1A, 0, 6, 1, 0, &H20, 0, 1, 2, 0, &H21, 0, 1, 3, 0, &H22, 0, 4,
                            4, 0, &H26, 0, 1, &HFF, &HF, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
                    Case &H10
                        cnnPg = Abrir_Pg(bytDatos, bwrResp)
                    Case &H1
                        Dim intIni As Integer = BitConverter.ToInt32(bytDatos, 0)
                        Ejecutar(New NpgsqlCommand(Traducir(Encoding.Unicode.GetString(bytDatos, intIni, bytDatos.Length - intIni)), cnnPg), bwrResp)
                    Case &H3
                        Ejecutar(Leer_Rpc(bytDatos, cnnPg), bwrResp)
                    Case &H6
                        Escribir_Done(bwrResp, &H20, 0)
                End Select
                Enviar(stmRed, stmResp.ToArray())
            Loop
        Catch ex As EndOfStreamException
        Catch ex As IOException
        Finally
            If cnnPg IsNot Nothing Then cnnPg.Dispose()
            tcpCliente.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads one client message, which may span packets: the last packet has status bit 1.
    ''' </summary>
    Private Function Leer_Mensaje(ByVal stmRed As Stream, ByRef bytTipo As Byte) As Byte()
        Dim stmMensaje As New MemoryStream
        Dim bytCab(7) As Byte
        Do
            stmRed.ReadExactly(bytCab)
            bytTipo = bytCab(0)
            Dim bytDatos(bytCab(2) * 256 + bytCab(3) - 9) As Byte
            stmRed.ReadExactly(bytDatos)
            stmMensaje.Write(bytDatos)
            If (bytCab(1) And 1) = 1 Then Return stmMensaje.ToArray()
        Loop
    End Function

    ''' <summary>
    ''' Sends a reply as type 4 packets of at most 4096 bytes, the last one with status 1.
    ''' </summary>
    Private Sub Enviar(ByVal stmRed As Stream, ByVal bytResp As Byte())
        Dim intPos As Integer = 0
        Do
            Dim intLon As Integer = Math.Min(4088, bytResp.Length - intPos)
            Dim bytFin As Byte = If(intPos + intLon = bytResp.Length, 1, 0)
            stmRed.Write(New Byte() {4, bytFin, (intLon + 8) >> 8, (intLon + 8) And 255, 0, 0, 1, 0})
            stmRed.Write(bytResp, intPos, intLon)
            intPos += intLon
        Loop Until intPos = bytResp.Length
    End Sub

    ''' <summary>
    ''' LOGIN7: opens the PostgreSQL database that the login names (lower-cased; master is postgres) and
    ''' answers LOGINACK, or an ERROR token where it can't be opened.
    ''' </summary>
    Private Function Abrir_Pg(ByVal bytDatos As Byte(), ByVal bwrResp As BinaryWriter) As NpgsqlConnection
        Dim strBD As String = Encoding.Unicode.GetString(bytDatos, BitConverter.ToUInt16(bytDatos, 68),
            2 * BitConverter.ToUInt16(bytDatos, 70)).ToLowerInvariant()
        Dim csbPg As New NpgsqlConnectionStringBuilder(strPg)
        csbPg.Database = If(strBD = "master" Or strBD = "", "postgres", strBD)
        csbPg.Pooling = False
        Dim cnnPg As New NpgsqlConnection(csbPg.ConnectionString)
        Try
            cnnPg.Open()
        Catch ex As Exception
            Escribir_Error(bwrResp, ex.Message)
            Return Nothing
        End Try
        Const strNombre As String = "PostgreSQL"
        bwrResp.Write(CByte(&HAD))
        bwrResp.Write(CUShort(10 + 2 * strNombre.Length))
        bwrResp.Write(New Byte() {1, &H74, 0, 0, 4})
        Escribir_Texto1(bwrResp, strNombre)
        bwrResp.Write(New Byte() {&HF, 0, 7, &HD0, &HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
        Escribir_Done(bwrResp, 0, 0)
        Return cnnPg
    End Function

    ''' <summary>
    ''' RPC sp_executesql: @stmt, @params, then the NVARCHAR parameters, which go to Npgsql by name.
    ''' </summary>
    Private Function Leer_Rpc(ByVal bytDatos As Byte(), ByVal cnnPg As NpgsqlConnection) As NpgsqlCommand
        Dim cmdPg As New NpgsqlCommand("", cnnPg)
        Dim intPos As Integer = BitConverter.ToInt32(bytDatos, 0) + 6
        Dim intPar As Integer = 0
        While intPos < bytDatos.Length
            Dim strNombre As String = Encoding.Unicode.GetString(bytDatos, intPos + 1, 2 * bytDatos(intPos))
            ' The name, the status byte, then NVARCHAR: type, max length and collation.
            intPos += 2 + 2 * bytDatos(intPos) + 8
            Dim intLon As Integer = BitConverter.ToUInt16(bytDatos, intPos)
            Dim objValor As Object = DBNull.Value
            If intLon <> &HFFFF Then
                objValor = Encoding.Unicode.GetString(bytDatos, intPos + 2, intLon)
                intPos += intLon
            End If
            intPos += 2
            If intPar = 0 Then
                cmdPg.CommandText = Traducir(objValor)
            ElseIf intPar > 1 Then
                cmdPg.Parameters.AddWithValue(strNombre, objValor)
            End If
            intPar += 1
        End While
        Return cmdPg
    End Function

    ''' <summary>
    ''' The T-SQL that this project sends, in PostgreSQL's words.
    ''' </summary>
    Function Traducir(ByVal strSql As String) As String
        strSql = Regex.Replace(strSql, "TOP\s*\(\s*\d+\s*\)\s*PERCENT\s*", "", RegexOptions.IgnoreCase)
        strSql = Regex.Replace(strSql, "\bIDENTITY\b", "GENERATED BY DEFAULT AS IDENTITY", RegexOptions.IgnoreCase)
        strSql = Regex.Replace(strSql, "\bdatetime\b", "timestamp", RegexOptions.IgnoreCase)
        strSql = Regex.Replace(strSql, "\bDAY\(([^()]*)\)", "EXTRACT(DAY FROM $1)", RegexOptions.IgnoreCase)
        Return Regex.Replace(strSql, "(ALTER\s+TABLE\s+\w+\s+ALTER\s+COLUMN\s+\w+\s+)", "$1TYPE ", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Runs the command on PostgreSQL and writes its results as COLMETADATA, ROW and DONE tokens, every
    ''' column NVARCHAR text, or PostgreSQL's error as an ERROR token.
    ''' </summary>
    Private Sub Ejecutar(ByVal cmdPg As NpgsqlCommand, ByVal bwrResp As BinaryWriter)
        Try
            Using rdrPg As NpgsqlDataReader = cmdPg.ExecuteReader()
                Do
                    If rdrPg.FieldCount > 0 Then
                        bwrResp.Write(CByte(&H81))
                        bwrResp.Write(CUShort(rdrPg.FieldCount))
                        For intCol As Integer = 0 To rdrPg.FieldCount - 1
                            bwrResp.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                            Escribir_Texto1(bwrResp, rdrPg.GetName(intCol))
                        Next
                        Dim lngFilas As Long = 0
                        While rdrPg.Read()
                            bwrResp.Write(CByte(&HD1))
                            For intCol As Integer = 0 To rdrPg.FieldCount - 1
                                If rdrPg.IsDBNull(intCol) Then
                                    bwrResp.Write(CUShort(&HFFFF))
                                Else
                                    Dim bytValor As Byte() = Encoding.Unicode.GetBytes(
                                        Convert.ToString(rdrPg.GetValue(intCol), Globalization.CultureInfo.InvariantCulture))
                                    bwrResp.Write(CUShort(bytValor.Length))
                                    bwrResp.Write(bytValor)
                                End If
                            Next
                            lngFilas += 1
                        End While
                        Escribir_Done(bwrResp, &H11, lngFilas)
                    End If
                Loop While rdrPg.NextResult()
                Escribir_Done(bwrResp, If(rdrPg.RecordsAffected >= 0, &H10, 0), Math.Max(rdrPg.RecordsAffected, 0))
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message & " <- " & cmdPg.CommandText)
            Escribir_Error(bwrResp, ex.Message)
        End Try
    End Sub

    Private Sub Escribir_Error(ByVal bwrResp As BinaryWriter, ByVal strMensaje As String)
        Dim stmError As New MemoryStream
        Dim bwrError As New BinaryWriter(stmError)
        bwrError.Write(50000)
        bwrError.Write(New Byte() {1, 16})
        bwrError.Write(CUShort(strMensaje.Length))
        bwrError.Write(Encoding.Unicode.GetBytes(strMensaje))
        Escribir_Texto1(bwrError, "SqlServer")
        bwrError.Write(New Byte() {0, 0, 0, 0, 0})
        bwrResp.Write(CByte(&HAA))
        bwrResp.Write(CUShort(stmError.Length))
        bwrResp.Write(stmError.ToArray())
        Escribir_Done(bwrResp, 2, 0)
    End Sub

    Private Sub Escribir_Done(ByVal bwrResp As BinaryWriter, ByVal intEstado As Integer, ByVal lngFilas As Long)
        bwrResp.Write(CByte(&HFD))
        bwrResp.Write(CUShort(intEstado))
        bwrResp.Write(CUShort(0))
        bwrResp.Write(lngFilas)
    End Sub

    Private Sub Escribir_Texto1(ByVal bwrResp As BinaryWriter, ByVal strTexto As String)
        bwrResp.Write(CByte(strTexto.Length))
        bwrResp.Write(Encoding.Unicode.GetBytes(strTexto))
    End Sub
End Module
