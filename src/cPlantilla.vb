Imports _Comunes
Imports cPlantillas.RellenarPlantilla
''' <summary>
''' Reads a template and a form record from the database and puts each field's value where the
''' template says [FIELD].
''' </summary>
Public Class cPlantilla
    ''' <summary>The fields of one form record, by name.</summary>
    Public Class cCatalogFormulario
        Inherits Dictionary(Of String, String)
    End Class

    Private cCom As cComunArea
    ''' <summary>
    ''' Upper-cased template extension, set only by LeerFicheroDesdeBD; both buscarReemplazar
    ''' methods append it to the output file name, so LeerFicheroDesdeBD must run before them.
    ''' </summary>
    Private formato As String
    ''' <summary>
    ''' Filled by Cargarformulario and read by Reemplazar, so a record must have been found before
    ''' any replacement is made.
    ''' </summary>
    Private campos As cCatalogFormulario

    Public Sub New(ByVal cCom As cComunArea)
        Me.cCom = cCom
    End Sub

    Public Sub LeerFicheroDesdeBD(ByVal ruta As String, ByVal tabla As String, ByVal columna As String, ByVal columnaId As String, ByVal valorId As String)
        ' The template row's id also fetches its extension; e.g. a template stored as
        ' carta.informe.docx gives DOCX.
        formato = New RellenarPlantilla().obtenerFormatoArchivo(cCom.BaseDatos.ConnectionString, valorId, tabla, columna, cCom).ToUpper()
        ' Table and column names can't be bound as parameters, so they go through IdentificadorSql
        ' and only the id value is bound as @ID.
        Dim cmd As New SqlCommand("SELECT " + IdentificadorSql(columna) + " FROM " + IdentificadorSql(tabla) + " WHERE " + IdentificadorSql(columnaId) + " = @ID", cCom.BaseDatos)
        cmd.Parameters.AddWithValue("@ID", valorId)
        ' ExecuteScalar gives the first column of the first row; with no matching row it gives
        ' Nothing and WriteAllBytes throws, so the caller gets an exception.
        File.WriteAllBytes(ruta, cmd.ExecuteScalar())
    End Sub

    Public Function Cargarformulario(ByVal nbFormulario As String, ByVal idRegistro As String, ByRef nbCatExec As String) As cCatalogFormulario
        nbCatExec = nbFormulario
        Dim tabla As New DataTable()
        Dim adaptador As New SqlDataAdapter("SELECT * FROM " + IdentificadorSql(nbFormulario) + " WHERE ID = @ID", cCom.BaseDatos)
        adaptador.SelectCommand.Parameters.AddWithValue("@ID", idRegistro)
        adaptador.Fill(tabla)
        ' With no record for that id, Nothing is returned and campos keeps whatever an earlier
        ' call left in it.
        If tabla.Rows.Count = 0 Then Return Nothing
        campos = New cCatalogFormulario()
        For Each columna As DataColumn In tabla.Columns
            ' Each column of the first row becomes a field keyed by its name, its value as text
            ' (DBNull gives an empty string); e.g. ID 7, NOMBRE Ana and CIUDAD Lugo fill [ID],
            ' [NOMBRE] and [CIUDAD].
            campos(columna.ColumnName) = tabla.Rows(0)(columna).ToString()
        Next
        Return campos
    End Function

    Public Function buscarReemplazarFICHEROPLANO(ByVal ruta As String, ByVal idRegistro As String, ByRef errores As String) As Boolean
        Try
            ' The filled text goes beside the template, as ruta plus "." plus the format (e.g.
            ' ruta.TXT), so the template itself is left unchanged.
            File.WriteAllText(ruta + "." + formato, Reemplazar(File.ReadAllText(ruta), False))
            Return True
        Catch ex As Exception
            errores = ex.Message
            Return False
        End Try
    End Function

    ' Word can't run here: LibreOffice turns the template into one flat XML file (fodt), the fields
    ' are replaced there, and it is turned back into the template's format and into PDF.
    Public Function buscarReemplazarDOCUMENTOSWORD(ByVal cCom As cComunArea, ByVal ruta As String, ByVal idRegistro As String, ByRef errores As String) As Boolean
        ' Every LibreOffice output lands in this folder, and the Finally removes it whether the
        ' steps succeed or fail.
        Dim carpeta As String = ruta + ".d"
        Try
            Dim fodt As String = Convertir(ruta, "fodt", carpeta)
            ' Values are XML-escaped because the fodt is XML: a value such as A&B would otherwise
            ' break the file.
            File.WriteAllText(fodt, Reemplazar(File.ReadAllText(fodt), True))
            ' A DOCX template is exported with the Word 2007 filter and any other format as doc,
            ' then moved over ruta plus the format, replacing any earlier file.
            File.Move(Convertir(fodt, If(formato = "DOCX", "docx:MS Word 2007 XML", "doc"), carpeta), ruta + "." + formato, True)
            ' A PDF is produced as well, as ruta.PDF, from the same filled fodt.
            File.Move(Convertir(fodt, "pdf", carpeta), ruta + ".PDF", True)
            Return True
        Catch ex As Exception
            errores = ex.Message
            Return False
        Finally
            If Directory.Exists(carpeta) Then Directory.Delete(carpeta, True)
        End Try
    End Function

    Public Function ConvertirFicheroEnRutaTemporalEnBinario(ByVal ruta As String, ByVal cCom As cComunArea) As Byte()
        Return File.ReadAllBytes(ruta)
    End Function

    Private Function Reemplazar(ByVal texto As String, ByVal enXml As Boolean) As String
        For Each campo In campos
            ' String.Replace is case-sensitive, so only the exact bracketed field name matches,
            ' and bracketed names with no field stay in the text.
            texto = texto.Replace("[" + campo.Key + "]", If(enXml, Security.SecurityElement.Escape(campo.Value), campo.Value))
        Next
        Return texto
    End Function

    ' soffice answers 0 even when it writes nothing, so the missing file is the failure.
    Private Function Convertir(ByVal fichero As String, ByVal filtro As String, ByVal carpeta As String) As String
        ' Passing the arguments as a list means paths with spaces need no quoting; WaitForExit
        ' makes the conversion finish before its output is looked for.
        Process.Start("soffice", {"--headless", "--convert-to", filtro, "--outdir", carpeta, fichero}).WaitForExit()
        ' LibreOffice names the output after the input with the filter's extension, the part
        ' before ":"; e.g. filter "docx:MS Word 2007 XML" on x.fodt gives carpeta/x.docx.
        Dim resultado As String = Path.Combine(carpeta, Path.GetFileNameWithoutExtension(fichero) + "." + filtro.Split(":"c)(0))
        If Not File.Exists(resultado) Then Throw New IOException("LibreOffice no ha convertido " + fichero)
        Return resultado
    End Function
End Class
