' Calls cPlantillas as the system that holds the data does: <connection string>, then "hola",
' "formato <idPlantilla> <tabla> <columna>" or the other arguments of sustituirElementosEnPlantillas_.
Module Ejemplo
    Sub Main(ByVal args As String())
        Dim cCom As New _Comunes.cComunArea(args(0))
        Dim plantillas As New cPlantillas.RellenarPlantilla()
        If args(1) = "hola" Then
            Console.WriteLine(plantillas.holaMundo())
        ElseIf args(1) = "formato" Then
            Console.WriteLine(plantillas.obtenerFormatoArchivo(args(0), args(2), args(3), args(4), cCom))
        Else
            Console.WriteLine(plantillas.sustituirElementosEnPlantillas_(cCom, args(0), args(1), args(2), args(3), args(4), args(5), args(6), args(7), args(8), args(9), args(10), args(11), args(12)))
        End If
    End Sub
End Module
