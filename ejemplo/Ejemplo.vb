' Calls cPlantillas as the system that holds the data does: <connection string>, then "hola",
' "formato <idPlantilla> <tabla> <columna>" or the other arguments of sustituirElementosEnPlantillas_.
Module Ejemplo
    Sub Main(ByVal a As String())
        Dim cCom As New _Comunes.cComunArea(a(0))
        Dim plantillas As New cPlantillas.RellenarPlantilla()
        If a(1) = "hola" Then
            Console.WriteLine(plantillas.holaMundo())
        ElseIf a(1) = "formato" Then
            Console.WriteLine(plantillas.obtenerFormatoArchivo(a(0), a(2), a(3), a(4), cCom))
        Else
            Console.WriteLine(plantillas.sustituirElementosEnPlantillas_(cCom, a(0), a(1), a(2), a(3), a(4), a(5), a(6), a(7), a(8), a(9), a(10), a(11), a(12)))
        End If
    End Sub
End Module
