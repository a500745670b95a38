' Stand-in for SQL Server, which can't run here: it speaks the part of TDS 7.4 that
' System.Data.SqlClient sends and runs each statement on a SQLite file.
' Usage: ServidorSql <port on 127.0.0.1> <SQLite file>

Public Module ServidorSql
    Private fichero As String
    Private cp1252 As Encoding

    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        cp1252 = Encoding.GetEncoding(1252)
        fichero = args(1)
        Dim escucha As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, CInt(args(0)))
        escucha.Start()
        Do
            Dim cliente = escucha.AcceptTcpClient()
            Task.Run(Sub() Atender(cliente))
        Loop
    End Sub

    Private Sub Atender(cliente As Net.Sockets.TcpClient)
        Using red = cliente.GetStream(), db As New SqliteConnection("Data Source=" + fichero)
            db.Open()
            Do
                Dim tipo As Integer
                Dim datos As Byte() = Leer(red, tipo)
                If datos Is Nothing Then Return
                Dim respuesta As New MemoryStream()
                Dim w As New BinaryWriter(respuesta)
                If tipo = &H12 Then
                    ' Pre-login: VERSION, and ENCRYPTION not supported.
                    w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                ElseIf tipo = &H10 Then
                    ' Login: collation (code page 1252), LOGINACK, DONE.
                    w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD, 32, 0, 1, &H74, 0, 0, 4, 11})
                    ' The login message's contents are never read, so any user name and password
                    ' is accepted, unlike SQL Server, which checks them.
                    w.Write(Encoding.Unicode.GetBytes("ServidorSql"))
                    w.Write(16)
                    Fin(w, 0, 0)
                Else
                    Try
                        Ejecutar(db, tipo, datos, w)
                    Catch ex As Exception
                        respuesta.SetLength(0)
                        Console.Error.WriteLine(ex)
                        Dim mensaje As Byte() = Encoding.Unicode.GetBytes(ex.Message)
                        w.Write(CByte(&HAA))
                        w.Write(CShort(mensaje.Length + 14))
                        ' Every error is sent with number 50000 and severity 16, whatever went
                        ' wrong, unlike SQL Server, which reports each error's own number.
                        w.Write(50000)
                        w.Write(New Byte() {1, 16})
                        w.Write(CShort(mensaje.Length / 2))
                        w.Write(mensaje)
                        w.Write(New Byte() {0, 0, 0, 0, 0, 0})
                        Fin(w, 2, 0)
                    End Try
                End If
                Dim todo As Byte() = respuesta.ToArray()
                Dim p As Integer = 0
                Do
                    Dim n As Integer = Math.Min(4088, todo.Length - p)
                    red.Write(New Byte() {4, If(p + n = todo.Length, 1, 4), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0})
                    red.Write(todo, p, n)
                    p += n
                Loop While p < todo.Length
            Loop
        End Using
    End Sub

    ' One client message, over as many packets as it takes; Nothing when the client has gone.
    Private Function Leer(red As Stream, ByRef tipo As Integer) As Byte()
        Dim datos As New MemoryStream()
        Dim cabecera(7) As Byte
        Do
            If red.ReadAtLeast(cabecera, 8, False) < 8 Then Return Nothing
            tipo = cabecera(0)
            Dim cuerpo(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            red.ReadExactly(cuerpo)
            datos.Write(cuerpo)
        Loop Until (cabecera(1) And 1) = 1
        Return datos.ToArray()
    End Function

    ' SQL batch: the text after ALL_HEADERS. RPC (sp_executesql): the SQL, its declarations, then
    ' the parameters.
    Private Sub Ejecutar(db As SqliteConnection, tipo As Integer, datos As Byte(), w As BinaryWriter)
        Dim p As Integer = BitConverter.ToInt32(datos, 0)
        Dim cmd As SqliteCommand = db.CreateCommand()
        If tipo = 1 Then
            cmd.CommandText = Encoding.Unicode.GetString(datos, p, datos.Length - p)
        Else
            p += 6
            Dim orden As Integer = 0
            Do While p < datos.Length
                Dim nombre As String = Encoding.Unicode.GetString(datos, p + 1, datos(p) * 2)
                p += datos(p) * 2 + 2
                Dim dato As Object = Valor(datos, p)
                If orden = 0 Then cmd.CommandText = dato
                ' The second RPC parameter, the declarations, is read but never applied, unlike
                ' sp_executesql, which types the parameters by it.
                If orden > 1 Then cmd.Parameters.AddWithValue(nombre, dato)
                orden += 1
            Loop
        End If
        Using lector As SqliteDataReader = cmd.ExecuteReader()
            Do
                If lector.FieldCount > 0 Then Filas(lector, w)
            Loop While lector.NextResult()
            Fin(w, &H10, Math.Max(lector.RecordsAffected, 0))
        End Using
    End Sub

    Private Function Valor(datos As Byte(), ByRef p As Integer) As Object
        Dim tipo As Byte = datos(p)
        Dim n As Integer
        Select Case tipo
            Case &H26
                n = If(datos(p + 2) = 0, -1, datos(p + 2))
                p += 3
            Case &H22
                n = BitConverter.ToInt32(datos, p + 5)
                p += 9
            Case &HA7, &HE7
                n = BitConverter.ToUInt16(datos, p + 8)
                p += 10
                If n = &HFFFF Then n = -1
            Case Else
                Throw New NotSupportedException("Tipo de parametro no admitido: " & tipo)
        End Select
        If n < 0 Then Return DBNull.Value
        Dim v As Byte() = datos.AsSpan(p, n).ToArray()
        p += n
        If tipo = &H26 Then Return If(n = 4, BitConverter.ToInt32(v), BitConverter.ToInt64(v))
        If tipo = &H22 Then Return v
        Return If(tipo = &HA7, cp1252, Encoding.Unicode).GetString(v)
    End Function

    ' Whole-number columns go as INTN 8, blobs as VARBINARY(MAX) and the rest as NVARCHAR(MAX).
    Private Sub Filas(lector As SqliteDataReader, w As BinaryWriter)
        Dim filas As New List(Of Object())
        Do While lector.Read()
            Dim fila(lector.FieldCount - 1) As Object
            lector.GetValues(fila)
            filas.Add(fila)
        Loop
        Dim clases(lector.FieldCount - 1) As Integer
        w.Write(CByte(&H81))
        w.Write(CShort(lector.FieldCount))
        For i As Integer = 0 To lector.FieldCount - 1
            ' Columns are typed from the returned values, not as declared: an INT column comes
            ' back as a 64-bit integer and, with no rows, every column as an integer, unlike SQL
            ' Server.
            clases(i) = If(filas.Any(Function(f) TypeOf f(i) Is Byte()), 2, If(filas.All(Function(f) TypeOf f(i) Is Long OrElse f(i) Is DBNull.Value), 0, 1))
            w.Write(New Byte() {0, 0, 0, 0, 1, 0})
            w.Write(If(clases(i) = 0, New Byte() {&H26, 8}, If(clases(i) = 2, New Byte() {&HA5, &HFF, &HFF}, New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})))
            w.Write(CByte(lector.GetName(i).Length))
            w.Write(Encoding.Unicode.GetBytes(lector.GetName(i)))
        Next
        For Each fila In filas
            w.Write(CByte(&HD1))
            For i As Integer = 0 To fila.Length - 1
                If clases(i) = 0 Then
                    w.Write(CByte(If(fila(i) Is DBNull.Value, 0, 8)))
                    If fila(i) IsNot DBNull.Value Then w.Write(CLng(fila(i)))
                ElseIf fila(i) Is DBNull.Value Then
                    w.Write(-1L)
                Else
                    Dim bytes As Byte() = If(clases(i) = 2, fila(i), Encoding.Unicode.GetBytes(fila(i).ToString()))
                    w.Write(CLng(bytes.Length))
                    If bytes.Length > 0 Then
                        w.Write(bytes.Length)
                        w.Write(bytes)
                    End If
                    w.Write(0)
                End If
            Next
        Next
        Fin(w, &H10, filas.Count)
    End Sub

    Private Sub Fin(w As BinaryWriter, estado As Short, filas As Long)
        w.Write(CByte(&HFD))
        w.Write(estado)
        w.Write(CShort(0))
        w.Write(filas)
    End Sub
End Module
