' Start of the library: creates CValidaInscripcionTaller with the connection string given first,
' calls the method named second with the rest of the arguments in the method's own order, and
' prints the result, obj_cupos and msg_error.
' mono Ejemplo.exe <connection string> Valida_Inscripcion_Taller clave_materia clave_carrera
'   rpe_profesor ciclo_inscribir periodo_inscribir clave_unica plan inscribe_x_programa_taller
'   es_web grado nivel [grupo]
' mono Ejemplo.exe <connection string> Valida_Inscripcion_Taller2 ... nivel
'   noInsertarParaAutorizaciones [grupo]
Imports Valida_Inscripcion_Taller

Module Ejemplo

    Sub Main(a As String())
        Dim validador As New CValidaInscripcionTaller(a(0))
        Dim obj_cupos As CValidaInscripcionTaller.CUPOS
        Dim msg_error As String = ""
        Dim resultado As Boolean
        If a(1) = "Valida_Inscripcion_Taller2" Then
            resultado = validador.Valida_Inscripcion_Taller2(a(2), a(3), a(4), a(5), a(6), a(7), a(8), obj_cupos, a(9), a(10), msg_error, a(11), a(12), a(13), If(a.Length > 14, a(14), "NORMAL"))
        Else
            resultado = validador.Valida_Inscripcion_Taller(a(2), a(3), a(4), a(5), a(6), a(7), a(8), obj_cupos, a(9), a(10), msg_error, a(11), a(12), If(a.Length > 13, a(13), "NORMAL"))
        End If
        Console.WriteLine("resultado: " & resultado)
        Console.WriteLine("obj_cupos: " & obj_cupos.ToString())
        Console.WriteLine("msg_error: " & msg_error)
    End Sub

End Module
