' One class, so the tests run one at a time: LibreOffice loses one of two conversions at once.
Public Class PruebasPlantillas
    ''' <summary>
    ''' Port 14331 is where the static constructor starts ServidorSql.
    ''' </summary>
    Const Cadena As String = "Server=127.0.0.1,14331;User ID=sa;Password=sa"
    Const Texto As String = "Hola [NOMBRE] de [CIUDAD]"
    ''' <summary>
    ''' Each test instance gets its own fresh temp folder; the trailing slash lets it be used as a
    ''' prefix for the files written there.
    ''' </summary>
    ReadOnly ruta As String = Directory.CreateTempSubdirectory().FullName + "/"

    Shared Sub New()
        ' The server runs on a background task over a new SQLite file for the whole run; the
        ' one-second sleep gives it time to start listening before the first connection.
        Task.Run(Sub() ServidorSql.ServidorSql.Main({"14331", Path.GetTempFileName()}))
        Threading.Thread.Sleep(1000)
        ' The schema script is found relative to the working directory; after it come form record
        ' 7 (Ana, Lugo), which every filling test uses, and SALIDAS, where outputs are stored.
        Consultar(File.ReadAllText("../../../../src/plantillas.sql") + "CREATE TABLE FORMULARIO (ID INT, NOMBRE TEXT, CIUDAD TEXT); INSERT INTO FORMULARIO VALUES (7, 'Ana', 'Lugo'); CREATE TABLE SALIDAS (ID INT, DOC TEXT, DOCDATOS IMAGE);")
    End Sub

    Shared Function Consultar(sql As String, Optional id As String = "", Optional nombre As String = "", Optional datos As Byte() = Nothing) As Object()
        Using conn As New SqlConnection(Cadena), cmd As New SqlCommand(sql, conn)
            ' All three parameters are always sent, whether or not the SQL uses them, with missing
            ' bytes sent as an empty array.
            cmd.Parameters.AddWithValue("@ID", id)
            cmd.Parameters.AddWithValue("@NOMBRE", nombre)
            cmd.Parameters.Add("@DATOS", SqlDbType.Image).Value = If(datos, New Byte() {})
            conn.Open()
            Dim lector As SqlDataReader = cmd.ExecuteReader()
            ' Only the first two columns of the first row are returned; with no row both stay
            ' Nothing.
            Dim fila(1) As Object
            If lector.Read() Then lector.GetValues(fila)
            Return fila
        End Using
    End Function

    ' Template `id` and an empty output row with the same id.
    Sub Guardar(id As String, nombre As String, datos As Byte())
        Consultar("INSERT INTO PLANTILLAS VALUES (@ID, @NOMBRE, @DATOS); INSERT INTO SALIDAS (ID) VALUES (@ID)", id, nombre, datos)
    End Sub

    ' Template `id` filled with form record 7 and stored: the stored bytes, once their name is checked.
    Function Guardado(id As String, nombre As String, plantilla As Byte(), pdf As String, formato As String) As Byte()
        Guardar(id, nombre, plantilla)
        ' The storing tests pass "0" as the last argument; TextoDejadoEnLaCarpeta passes "1" and
        ' checks the folder instead.
        Assert.True(Rellenar(id, "7", pdf, "0"))
        Dim fila As Object() = Consultar("SELECT DOC, DOCDATOS FROM SALIDAS WHERE ID = @ID", id)
        ' The stored name is "salida" plus the format, e.g. salida.HTML, or salida.PDF when a PDF
        ' is asked for.
        Assert.Equal("salida." + formato, CStr(fila(0)))
        Return fila(1)
    End Function

    Function Rellenar(id As String, formulario As String, pdf As String, salida As String, Optional idSalida As String = Nothing) As Boolean
        ' Output name salida, form table FORMULARIO, and output table SALIDAS with columns DOC,
        ' DOCDATOS and key ID are fixed; the output id defaults to the template id, matching the
        ' row Guardar created.
        Return New RellenarPlantilla().sustituirElementosEnPlantillas_(New cComunArea(Cadena), Cadena, ruta, id, formulario, "salida", "FORMULARIO", pdf, "SALIDAS", "DOC", "DOCDATOS", "ID", If(idSalida, id), salida)
    End Function

    <Fact>
    Sub FormatoYDisponibilidad()
        ' No template bytes are needed: the name alone decides the format, and for
        ' carta.informe.docx only the last extension, docx, comes back.
        Guardar("1", "carta.informe.docx", Nothing)
        Assert.Equal("docx", New RellenarPlantilla().obtenerFormatoArchivo(Cadena, "1", "PLANTILLAS", "PLANTILLADATOS", New cComunArea(Cadena)))
        Assert.True(New RellenarPlantilla().holaMundo())
    End Sub

    <Fact>
    Sub TextoDejadoEnLaCarpeta()
        Guardar("2", "carta.txt", Encoding.UTF8.GetBytes(Texto))
        Assert.True(Rellenar("2", "7", "0", "1"))
        ' Exactly one file in the folder may match *.doc.TXT, and it must hold both fields
        ' replaced.
        Assert.Equal("Hola Ana de Lugo", File.ReadAllText(Directory.GetFiles(ruta, "*.doc.TXT").Single()))
    End Sub

    <Fact>
    Sub HtmlGuardado()
        Dim datos As Byte() = Guardado("3", "carta.html", Encoding.UTF8.GetBytes("<p>" + Texto + "</p>"), "0", "HTML")
        Assert.Equal("<p>Hola Ana de Lugo</p>", Encoding.UTF8.GetString(datos))
    End Sub

    ' No form record; a template that isn't there; a non-numeric output id.
    <Fact>
    Sub ErroresSinNadaGuardado()
        Guardar("4", "carta.txt", Encoding.UTF8.GetBytes(Texto))
        Assert.False(Rellenar("4", "99", "0", "0"))
        Assert.False(Rellenar("40", "7", "0", "0", "4"))
        Assert.False(Rellenar("4", "7", "0", "0", "x"))
        ' None of the three failures may have written an output name into row 4.
        Assert.Equal(DBNull.Value, Consultar("SELECT DOC FROM SALIDAS WHERE ID = @ID", "4")(0))
    End Sub

    <Fact>
    Sub DocxGuardadoComoWord()
        ' The stored DOCX is opened as a zip so that its body XML can be searched for the replaced
        ' text.
        Dim docx As New Compression.ZipArchive(New MemoryStream(Guardado("5", "carta.docx", File.ReadAllBytes("../../../carta.docx"), "0", "DOCX")))
        Assert.Contains("Hola Ana de Lugo", New StreamReader(docx.GetEntry("word/document.xml").Open()).ReadToEnd())
        ' After the output is stored, the test's folder must hold exactly one file.
        Assert.Single(Directory.GetFiles(ruta))
    End Sub

    <Fact>
    Sub DocDadoComoPdf()
        ' With "1" for pdf, the stored bytes are a PDF, named salida.PDF; they are written out so
        ' pdftotext can read them.
        File.WriteAllBytes(ruta + "s.pdf", Guardado("6", "carta.doc", File.ReadAllBytes("../../../carta.doc"), "1", "PDF"))
        ' Given "-" as its output, pdftotext writes the text to standard output, which is read
        ' whole.
        Dim pdftotext As Process = Process.Start(New ProcessStartInfo("pdftotext", {ruta + "s.pdf", "-"}) With {.RedirectStandardOutput = True})
        Assert.Contains("Hola Ana de Lugo", pdftotext.StandardOutput.ReadToEnd())
    End Sub
End Class
