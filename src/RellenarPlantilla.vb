' Fills a document template stored in the database with the data of one form record, then saves
' the result into an output table the caller names. The entry point reads the template's table and
' column from the OPCIONES settings and gets the file format from the stored file name through
' obtenerFormatoArchivo. It copies the template to a temporary folder through cPlantilla, which
' then replaces the fields either as plain text (TXT, HTM) or as a Word document, optionally
' rendered to PDF. The filled file is read as bytes and written with a parameterised UPDATE whose
' table and column names pass through IdentificadorSql.
Imports _Apunte
Imports _Comunes
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports cPlantillas.cPlantilla
Public Class RellenarPlantilla
    Protected PreferenciasDeUsuario As cPreferenciasDeUsuario = Nothing


    ''' <summary>
    ''' Returns False when the form record cannot be loaded, when plain-text replacement fails, or
    ''' when an exception is caught. Salida chooses whether the result is stored: "0" writes it to
    ''' nbTablaGuardarSalida, while in the Word branch "1" or no value returns True without storing
    ''' and leaves the temporary files in place.
    ''' </summary>
    Public Function sustituirElementosEnPlantillas_(ByVal cCom As cComunArea, ByVal cadCon As String, ByVal rutaFicherosTemporales As String, ByVal IdPlantilla As String, ByVal idRegistroForm As String, ByVal nbDocSalida As String, ByVal nbFormulario As String, ByVal devolverEnPDF As String, ByVal nbTablaGuardarSalida As String, ByVal nbColumnaSalida As String, ByVal nbColumnaDatosSalida As String, ByVal nbColumnaIdSalida As String, ByVal idDocumentoSalida As String, ByVal Salida As String) As Boolean
        Try

            cCom.Log("cCom creada", "traza plantilla")
            If cCom IsNot Nothing Then
                cCom.Log("cCom no es nula y va a reabrir la conexion de ddbb", "traza plantilla")
                cCom.Reabrir()
                cCom.Log("ddbb reabierta", "traza plantilla")

                ' Both names are read from the 'valor' column of their OPCIONES row and uppercased
                ' before use.
                Dim nbTablaPlantilla As String = New cSelect_(cCom.BaseDatos, "SELECT * FROM OPCIONES WHERE CLAVE='CATALOGO_PLANTILLA_TABLA'").Campo("valor").ToString()
                nbTablaPlantilla = nbTablaPlantilla.ToUpper()
                Dim nbColumnaPlantilla As String = New cSelect_(cCom.BaseDatos, "SELECT * FROM OPCIONES WHERE CLAVE='CATALOGO_PLANTILLA_COLUMNA'").Campo("valor").ToString()
                nbColumnaPlantilla = nbColumnaPlantilla.ToUpper()

                cCom.Log("Obtener ruta de ficheros temporales", "traza plantilla")
                cCom.Log("ruta obtenida :" + rutaFicherosTemporales + "va obtener formato fichero", "traza plantilla")

                Dim formatoFichero As String = obtenerFormatoArchivo(cadCon, IdPlantilla, nbTablaPlantilla, nbColumnaPlantilla, cCom)
                formatoFichero = formatoFichero.ToUpper()
                cCom.Log("formato obtenido : " + formatoFichero, "traza plantilla")
                cCom.Log("va a por el manejador de plantillas", "traza plantilla")

                Dim manejadorPlantillas As New cPlantilla(cCom)
                ' With form "FACT" and document "15" this gives "FACT-15-" plus a timestamp with a
                ' 12-hour hour field plus ".doc". The filled result is then expected at this name
                ' followed by "." and the format, such as "FACT-15-….doc.PDF".
                Dim nbFichero As String = nbFormulario + "-" + idDocumentoSalida + "-" + System.DateTime.Now.ToString("yyyyMMddhhmmss") + ".doc"

                cCom.Log("leer fichero de la ddbb", "traza plantilla")
                manejadorPlantillas.LeerFicheroDesdeBD(rutaFicherosTemporales + nbFichero, nbTablaPlantilla, nbColumnaPlantilla, "ID", IdPlantilla)

                cCom.Log("obtener datos del formulario", "traza plantilla")
                Dim nbCatExec As String = ""
                ' Only whether a form object comes back matters here; nbCatExec is passed empty.
                Dim oEF As cCatalogFormulario = manejadorPlantillas.Cargarformulario(nbFormulario, idRegistroForm, nbCatExec)

                cCom.Log("datos form obtenidos", "traza plantilla")


                If oEF Is Nothing Then

                    Return False
                Else

                    Dim errores As String = ""

                    ' Plain-text and HTML templates are filled in place; afterwards control
                    ' reaches the Word check, which cannot match these formats.
                    If formatoFichero = "TXT" Or formatoFichero.Contains("HTM") Then


                        If manejadorPlantillas.buscarReemplazarFICHEROPLANO(rutaFicherosTemporales + nbFichero, idRegistroForm, errores) Then
                            ' Salida is compared numerically with 0 here, unlike the string
                            ' comparison used in the Word branch.
                            If Salida = 0 And Salida <> Nothing Then
                                Dim datos As Byte() = manejadorPlantillas.ConvertirFicheroEnRutaTemporalEnBinario(rutaFicherosTemporales + nbFichero + "." + formatoFichero, cCom)
                                Using conn As New SqlConnection(cCom.BaseDatos.ConnectionString)
                                ' Table and column names are bracket-quoted by IdentificadorSql
                                ' and the values are passed as parameters. nbColumnaSalida
                                ' receives the output file name and nbColumnaDatosSalida the
                                ' bytes.
                                Dim sqlupdate As New SqlCommand("UPDATE " + IdentificadorSql(nbTablaGuardarSalida) + " SET " + IdentificadorSql(nbColumnaSalida) + " = @DOCUMENTO ," + IdentificadorSql(nbColumnaDatosSalida) + " = @DOCUMENTODATOS WHERE " + IdentificadorSql(nbColumnaIdSalida) + " = @IDDOC", conn)

                                sqlupdate.Parameters.Add("@DOCUMENTO", SqlDbType.VarChar).Value = nbDocSalida + "." + formatoFichero
                                sqlupdate.Parameters.Add("@DOCUMENTODATOS", SqlDbType.Image, datos.Length).Value = datos
                                ' idDocumentoSalida is a string given to an Int parameter, so it
                                ' is converted when the command runs. A non-numeric value raises
                                ' an error that the outer Catch turns into False.
                                sqlupdate.Parameters.Add("@IDDOC", SqlDbType.Int).Value = idDocumentoSalida

                                conn.Open()
                                sqlupdate.ExecuteNonQuery()
                                End Using
                            End If
                        Else
                            Return False
                        End If

                    End If
                    If formatoFichero = "DOC" Or formatoFichero = "DOCX" Then
                        Try
                            ' Switching the format to PDF before the replacement changes both the
                            ' result path read below and the extension stored with nbDocSalida.
                            If devolverEnPDF = "1" Then
                                formatoFichero = "PDF"
                            End If

                            If manejadorPlantillas.buscarReemplazarDOCUMENTOSWORD(cCom, rutaFicherosTemporales + nbFichero, idRegistroForm, errores) Then
                                If Salida = "0" Then


                                    Dim rutaFicheroOk As String = rutaFicherosTemporales + nbFichero + "." + formatoFichero

                                    cCom.Log("insertar fichero en binario", "traza plantilla")

                                    Dim datos As Byte() = manejadorPlantillas.ConvertirFicheroEnRutaTemporalEnBinario(rutaFicheroOk, cCom)

                                    cCom.Log("va a eliminar fichero del temporal sustituido", "traza plantilla")
                                    ' The filled result and the template copy are deleted only
                                    ' after their bytes are in memory, so the UPDATE below does
                                    ' not depend on the files.
                                    If System.IO.File.Exists(rutaFicheroOk) Then
                                        System.IO.File.Delete(rutaFicheroOk)
                                        cCom.Log("Eliminado del temporal", "traza plantilla")
                                    End If


                                    cCom.Log("va a eliminar fichero del temporal plantilla (vacio)", "traza plantilla")
                                    If System.IO.File.Exists(rutaFicherosTemporales + nbFichero) Then
                                        System.IO.File.Delete(rutaFicherosTemporales + nbFichero)
                                        cCom.Log("Eliminado del temporal", "traza plantilla")
                                    End If


                                    cCom.Log("va a updatear en la base de datos", "traza plantilla")
                                    nbColumnaDatosSalida = nbColumnaDatosSalida.ToUpper()
                                    nbColumnaSalida = nbColumnaSalida.ToUpper()
                                    Using conn As New SqlConnection(cCom.BaseDatos.ConnectionString)
                                    Dim sqlupdate As New SqlCommand("UPDATE " + IdentificadorSql(nbTablaGuardarSalida) + " SET " + IdentificadorSql(nbColumnaSalida) + " = @DOCUMENTO ," + IdentificadorSql(nbColumnaDatosSalida) + " = @DOCUMENTODATOS WHERE " + IdentificadorSql(nbColumnaIdSalida) + " = @IDDOC", conn)

                                    sqlupdate.Parameters.Add("@DOCUMENTO", SqlDbType.VarChar).Value = nbDocSalida + "." + formatoFichero
                                    sqlupdate.Parameters.Add("@DOCUMENTODATOS", SqlDbType.Image, datos.Length).Value = datos
                                    sqlupdate.Parameters.Add("@IDDOC", SqlDbType.Int).Value = idDocumentoSalida


                                    conn.Open()
                                    sqlupdate.ExecuteNonQuery()
                                    End Using
                                ElseIf Salida = Nothing Or Salida = "1" Then

                                    ' Here the Word result stays in the temporary folder and
                                    ' nothing is written to the database.
                                    Return True

                                End If
                            End If
                        Catch ex As Exception
                            Return False
                        End Try
                    End If

                    Return True


                End If

            End If
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    Function holaMundo() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Quotes a name that may include a schema as a SQL Server identifier. Each dot-separated part
    ''' is trimmed, stripped of surrounding brackets, has any remaining ']' doubled and is wrapped
    ''' in brackets. "dbo.Mi Tabla" becomes "[dbo].[Mi Tabla]", and "[dbo].[X]" stays "[dbo].[X]". A
    ''' dot inside brackets is also treated as a separator.
    ''' </summary>
    Friend Shared Function IdentificadorSql(ByVal nombre As String) As String
        Dim partes As String() = nombre.Split("."c)
        For i As Integer = 0 To partes.Length - 1
            partes(i) = "[" + partes(i).Trim().TrimStart("["c).TrimEnd("]"c).Replace("]", "]]") + "]"
        Next
        Return String.Join(".", partes)
    End Function


    'DEVUELVE LA EXTENSION DEL FICHERO DE LA PLANTILLA
    Function obtenerFormatoArchivo(ByVal cadCon As String, ByVal idPlantilla As String, ByVal tablaPlantilla As String, ByVal columnaPlantilla As String, _
                                      ByVal cCom As cComunArea) As String


        ' Removing "DATOS" turns a data column name such as "DOCUMENTODATOS" into "DOCUMENTO", and
        ' that is the column read here for the stored file name.
        columnaPlantilla = columnaPlantilla.ToUpper()
        columnaPlantilla = columnaPlantilla.Replace("DATOS", String.Empty)

        Dim idNumerico As Long
        Dim filtroId As String = "NULL"
        ' A non-numeric id leaves the filter as "ID = NULL", which matches no row in SQL. As a
        ' result, only numeric text reaches the query.
        If Long.TryParse(idPlantilla, idNumerico) Then filtroId = idNumerico.ToString()
        Dim nbDocumento As String = New cSelect_(cCom.BaseDatos, "SELECT " + IdentificadorSql(columnaPlantilla) + " FROM " + IdentificadorSql(tablaPlantilla) + " WHERE ID = " + filtroId).Campo(columnaPlantilla).ToString()


        ' Returns the text after the last dot: "plantilla.docx" gives "docx". With no dot,
        ' LastIndexOf gives -1, so the whole name is returned.
        Return nbDocumento.Substring(nbDocumento.LastIndexOf(".") + 1, nbDocumento.Length - nbDocumento.LastIndexOf(".") - 1)

    End Function


End Class
