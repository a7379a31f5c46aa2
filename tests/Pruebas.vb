' Tests of CValidaInscripcionTaller as its web and desktop callers use it, against the SQL Server
' stand-in (stubs/SqlServer) on sql/schema.sql and ejemplo/datos.sql. The desktop test needs a
' display (Xvfb).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports Valida_Inscripcion_Taller
Imports Xunit

' Starts the stand-in on a free port of 127.0.0.1 and stops it after the tests.
Public Class Servidor
    Implements IDisposable

    Private ReadOnly proceso As Process
    Public ReadOnly Cadena As String

    Public Sub New()
        Dim salida = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim puerto = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        proceso = Process.Start(New ProcessStartInfo("dotnet", $"stubs/SqlServer/bin/{Path.GetFileName(salida)}/net10.0/SqlServer.dll {puerto} sql/schema.sql ejemplo/datos.sql") With {
            .WorkingDirectory = Path.Combine(salida, "..", "..", ".."), .UseShellExecute = False, .RedirectStandardOutput = True})
        If proceso.StandardOutput.ReadLine() Is Nothing Then Throw New InvalidOperationException("the SQL Server stand-in did not start")
        Cadena = $"Data Source=127.0.0.1,{puerto};User ID=sa;Password=sa"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        proceso.Kill()
    End Sub
End Class

' Cycle 2025-2026, plan 2020. Period 01 has map setting 1, 03 has 0 in career 010, 02 has none.
Public Class Pruebas
    Implements IClassFixture(Of Servidor)

    Private ReadOnly validador As CValidaInscripcionTaller
    Private obj_cupos As CValidaInscripcionTaller.CUPOS
    Private msg_error As String

    Public Sub New(servidor As Servidor)
        validador = New CValidaInscripcionTaller(servidor.Cadena)
    End Sub

    Private Function Web(materia As String, carrera As String, rpe As String, periodo As String, alumno As String, Optional programa As Boolean = False, Optional grado As String = "L", Optional nivel As Short = 1) As Boolean
        obj_cupos = -1
        msg_error = ""
        Return validador.Valida_Inscripcion_Taller(materia, carrera, rpe, "2025-2026", periodo, alumno, 2020, obj_cupos, programa, True, msg_error, grado, nivel)
    End Function

    Private Function Web2(carrera As String, periodo As String, alumno As String, noInsertarParaAutorizaciones As Boolean) As Boolean
        msg_error = ""
        Return validador.Valida_Inscripcion_Taller2("1302", carrera, "101", "2025-2026", periodo, alumno, 2020, obj_cupos, False, True, msg_error, "L", 2, noInsertarParaAutorizaciones)
    End Function

    <Fact>
    Public Sub Web_permite_con_el_cupo_del_nivel_y_rechaza_con_su_motivo()
        Assert.True(Web("1301", "010", "101", "01", "5001"))
        Assert.Equal(CValidaInscripcionTaller.CUPOS.TOTAL, obj_cupos)
        Assert.True(Web("1302", "010", "101", "01", "5001"))
        Assert.Equal(CValidaInscripcionTaller.CUPOS.INTERMEDIO, obj_cupos)

        Assert.False(Web("1302", "010", "101", "02", "5001"))
        Assert.Contains("NO existe la Validación de Inscribir en Mapa Curricular", msg_error)
        Assert.False(Web("1302", "010", "101", "03", "5001"))
        Assert.Contains("fecha o programa diferente", msg_error)
        Assert.True(Web("1302", "010", "101", "03", "5001", programa:=True))
        Assert.False(Web("1301", "010", "101", "01", "5002"))
        Assert.Contains("Favor de darlas de baja: Cálculo I", msg_error)
        Assert.False(Web("1302", "003", "101", "01", "5003"))
        Assert.Contains("López Ruiz Ana", msg_error)
        Assert.True(Web("1302", "003", "102", "01", "5003"))
    End Sub

    <Fact>
    Public Sub Taller2_sin_insertar_no_lee_el_mapa_ni_la_regla_del_profesor()
        Assert.True(Web2("010", "02", "5001", True))
        Assert.True(Web2("003", "01", "5003", True))
        Assert.False(Web2("010", "02", "5001", False))
        Assert.Contains("NO existe la Validación", msg_error)
        Assert.False(Web2("003", "01", "5003", False))
        Assert.Contains("López Ruiz Ana", msg_error)
    End Sub

    ' The dialogs are answered from a timer on the calling thread, which the dialog's loop runs.
    <Fact>
    Public Sub Escritorio_muestra_el_motivo_y_el_supervisor_puede_inscribir()
        Dim titulos As New List(Of String)
        Dim respuesta = DialogResult.OK
        Dim reloj As New Timer With {.Interval = 300}
        AddHandler reloj.Tick, Sub()
                                   For Each dialogo In Application.OpenForms.Cast(Of Form).ToList()
                                       titulos.Add(dialogo.Text)
                                       dialogo.DialogResult = respuesta
                                   Next
                               End Sub
        reloj.Start()
        msg_error = ""
        Assert.False(validador.Valida_Inscripcion_Taller("1302", "010", "101", "2025-2026", "02", "5001", 2020, obj_cupos, False, False, msg_error, "L", 1))
        respuesta = DialogResult.Yes
        Assert.True(validador.Valida_Inscripcion_Taller("1302", "003", "101", "2025-2026", "01", "5003", 2020, obj_cupos, False, False, msg_error, "L", 1, "supervisoresescolarvisual"))
        reloj.Stop()
        Assert.Equal({"ERROR", "AVISO"}, titulos)
        Assert.Equal("", msg_error)
    End Sub

    ' Each case is in period 02, whose missing map setting would refuse it if it were checked.
    <Fact>
    Public Sub Sin_mas_revisiones_fuera_de_grado_L_materia_no_taller_nivel_10_de_003_y_carrera_sin_talleres()
        Assert.True(Web("1302", "010", "101", "02", "5001", grado:="M"))
        Assert.True(Web("2001", "010", "101", "02", "5001"))
        Assert.True(Web("1302", "003", "101", "02", "5003", nivel:=10))
        Assert.True(Web("1302", "020", "101", "02", "5001"))
        Assert.Equal("", msg_error)
    End Sub

End Class
