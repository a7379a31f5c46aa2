' Decides whether a student may enroll in a workshop subject. On the desktop the reasons are shown
' in message boxes; for the web they are written to msg_error instead. Each public method stores
' the web flag and user group in fields, then runs a chain of checks: the career's workshop list,
' the workshop level's capacity mode, the per-period map setting, a third-attempt authorization
' rule, and, for career "003", a rule against repeating a teacher. Each data helper opens its own
' short-lived SqlConnection on My.Settings.conexion. True lets the enrollment proceed, and several
' failed reads are thrown on so that the public methods' Catch turns them into False.
Option Explicit On
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms

''' <summary>
''' One instance can run many validations; the fields below only carry the latest public call's
''' flags to the private helpers.
''' </summary>
Public Class CValidaInscripcionTaller

    Private DT_ultimo_taller_inscrito As DataTable
    ''' <summary>
    ''' es_web and grupo are overwritten at the start of each public call. Busca_Cupo_Activo and
    ''' Busca_Materia_Taller read the field es_web to decide whether to show an error dialog, while
    ''' the other helpers receive the flag as a parameter.
    ''' </summary>
    Private es_web As Boolean

    Private grupo As String
    ''' <summary>
    ''' Compared against grupo after ToLower, so the caller's group name matches regardless of case;
    ''' only this group gets Yes/No override dialogs on the desktop.
    ''' </summary>
    Const GRUPO_SUPERVISOR = "supervisoresescolarvisual"

    ''' <summary>
    ''' Returned through obj_cupos only when the subject is found among the workshops. INTERMEDIO
    ''' also covers a level with no capacity row or a failed capacity read.
    ''' </summary>
    Public Enum CUPOS As Integer
        INTERMEDIO = 0
        TOTAL = 1
    End Enum

    ''' <summary>
    ''' Only stores cadena in the settings member ChangeConnectionString; every query below opens
    ''' its connection from My.Settings.conexion.
    ''' </summary>
    Public Sub New(ByVal cadena As String)

        My.Settings.ChangeConnectionString = cadena

    End Sub

    ''' <summary>
    ''' When noInsertarParaAutorizaciones is True, the map-setting lookup is skipped as if it had
    ''' returned 1, and career "003" is allowed before the repeated-teacher rule. The subject,
    ''' capacity and third-attempt checks still run.
    ''' </summary>
    Public Function Valida_Inscripcion_Taller2(clave_materia As String, clave_carrera As String, rpe_profesor As String, ciclo_inscribir As String, periodo_inscribir As String, clave_unica As String, _
                                                 plan As Short, ByRef obj_cupos As CUPOS, inscribe_x_programa_taller As Boolean, es_web1 As Boolean, ByRef msg_error As String, grado As String, nivel As Short, noInsertarParaAutorizaciones As Boolean, Optional grupo As String = "NORMAL") As Boolean
        es_web = es_web1
        Me.grupo = grupo

        ' This runs outside the Try. Regresa_Solo_Talleres_BD gives Nothing when the career has no
        ' workshops, and the enrollment is allowed; after a failed read it gives a DataSet with no
        ' table, whose Tables(0) below throws into the Catch, and the enrollment is refused.
        Dim ds_talleres As DataSet = Regresa_Solo_Talleres_BD(clave_carrera)
        Try
            ' Only grado "L" after trimming is validated; any other grade skips the checks and
            ' reaches the final Return True.
            If grado.Trim = "L" Then
                If ds_talleres IsNot Nothing Then

                    ' A subject not in the workshop list, or a level-10 subject in career "003",
                    ' makes Busca_Materia_Taller return False, and the method then falls through
                    ' to the final Return True with obj_cupos unchanged.
                    If Busca_Materia_Taller(clave_materia, clave_carrera, clave_unica, plan, ciclo_inscribir, periodo_inscribir, obj_cupos, ds_talleres.Tables(0), msg_error, nivel) Then
                        Dim inscribeXMapa As Short = 0
                        ' Forcing 1 sends the call down the same path as a career whose workshops
                        ' are enrolled through the curriculum map.
                        If noInsertarParaAutorizaciones Then
                            inscribeXMapa = 1
                        Else
                            inscribeXMapa = Regresa_InscribeTallerXMapa_TE(clave_carrera, ciclo_inscribir, periodo_inscribir)
                        End If

                        ' 1 means workshops are enrolled through the curriculum map in this
                        ' period, so no program flag is needed and the third-attempt rule comes
                        ' next.
                        If inscribeXMapa = 1 Then
                            If Validar_Inscribir_Tercera_Vez_Solo_Taller(clave_unica, ciclo_inscribir, periodo_inscribir, clave_materia, es_web, msg_error, Me.grupo) Then
                                ' These kardex rows are only used by the career "003" rule below;
                                ' for that career, a failed read throws into the Catch and the
                                ' enrollment is refused.
                                Dim dt_datos_talleres As DataTable = Regresa_Talleres_Inscritos_TE(clave_carrera, clave_unica, plan)

                                If clave_carrera = "003" Then
                                    If noInsertarParaAutorizaciones Then
                                        Return True
                                    End If
                                    Return CASO_Inscripcion_TallerxRPE_Diferente(rpe_profesor, dt_datos_talleres, clave_carrera, es_web, msg_error, Me.grupo)
                                Else
                                    Return True
                                End If
                            Else
                                Return False
                            End If


                        ElseIf inscribeXMapa = -1 Then
                            ' -1 comes from Regresa_InscribeTallerXMapa_TE when the career and
                            ' period have no row, the value is null, or the read failed.
                            If (es_web) Then
                                msg_error = "Ocurrió un error al Validar los requisitos del Taller" + vbCrLf + "NO existe la Validación de Inscribir en Mapa Curricular"
                            Else
                                MessageBox.Show("Ocurrió un error al Validar los requisitos del Taller." + vbCrLf + "NO existe la Validación de Inscribir en Mapa Curricular", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            End If

                            Return False
                        ElseIf inscribeXMapa = 0 Then

                            ' With map setting 0, only a caller that passes
                            ' inscribe_x_programa_taller True can enroll the workshop; otherwise
                            ' the student is told it happens at another date or program.
                            If inscribe_x_programa_taller Then
                                If Validar_Inscribir_Tercera_Vez_Solo_Taller(clave_unica, ciclo_inscribir, periodo_inscribir, clave_materia, es_web, msg_error, Me.grupo) Then
                                    Dim dt_datos_talleres As DataTable = Regresa_Talleres_Inscritos_TE(clave_carrera, clave_unica, plan)
                                    If clave_carrera = "003" Then
                                        If noInsertarParaAutorizaciones Then
                                            Return True
                                        End If
                                        Return CASO_Inscripcion_TallerxRPE_Diferente(rpe_profesor, dt_datos_talleres, clave_carrera, es_web, msg_error, Me.grupo)
                                    Else
                                        Return True
                                    End If
                                Else
                                    Return False
                                End If
                            Else
                                If (es_web) Then
                                    msg_error = "La INSCRIPCIÓN de TALLERES se realizará en una fecha o programa diferente"
                                Else
                                    MessageBox.Show("La INSCRIPCIÓN de TALLERES se realizará en una fecha o programa diferente", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                End If
                                Return False
                            End If

                        End If

                    End If
                Else
                    Return True
                End If
            End If
        Catch ex As Exception
            ' Any exception, including those thrown on by the helpers, refuses without setting
            ' msg_error, so a web caller can get False with msg_error unchanged.
            Return False
        End Try
        ' Reached for grades other than "L", subjects that are not workshops, and map values other
        ' than -1, 0 or 1.
        Return True

    End Function

    ''' <summary>
    ''' Runs the same chain as Valida_Inscripcion_Taller2 with noInsertarParaAutorizaciones False.
    ''' Here the map setting is always read, and career "003" always reaches the repeated-teacher
    ''' rule.
    ''' </summary>
    Public Function Valida_Inscripcion_Taller(clave_materia As String, clave_carrera As String, rpe_profesor As String, ciclo_inscribir As String, periodo_inscribir As String, clave_unica As String, _
                                                   plan As Short, ByRef obj_cupos As CUPOS, inscribe_x_programa_taller As Boolean, es_web1 As Boolean, ByRef msg_error As String, grado As String, nivel As Short, Optional grupo As String = "NORMAL") As Boolean
        es_web = es_web1
        Me.grupo = grupo

        Dim ds_talleres As DataSet = Regresa_Solo_Talleres_BD(clave_carrera)
        Try
            If grado.Trim = "L" Then
                If ds_talleres IsNot Nothing Then

                    If Busca_Materia_Taller(clave_materia, clave_carrera, clave_unica, plan, ciclo_inscribir, periodo_inscribir, obj_cupos, ds_talleres.Tables(0), msg_error, nivel) Then
                        Dim inscribeXMapa As Short = Regresa_InscribeTallerXMapa_TE(clave_carrera, ciclo_inscribir, periodo_inscribir)
                        If inscribeXMapa = 1 Then
                            If Validar_Inscribir_Tercera_Vez_Solo_Taller(clave_unica, ciclo_inscribir, periodo_inscribir, clave_materia, es_web, msg_error, Me.grupo) Then
                                Dim dt_datos_talleres As DataTable = Regresa_Talleres_Inscritos_TE(clave_carrera, clave_unica, plan)
                                ' Only career "003" is passed to
                                ' CASO_Inscripcion_TallerxRPE_Diferente; every other career is
                                ' allowed once the third-attempt rule passes.
                                If clave_carrera = "003" Then
                                    Return CASO_Inscripcion_TallerxRPE_Diferente(rpe_profesor, dt_datos_talleres, clave_carrera, es_web, msg_error, Me.grupo)
                                Else
                                    Return True
                                End If
                            Else
                                Return False
                            End If


                        ElseIf inscribeXMapa = -1 Then
                            If (es_web) Then
                                msg_error = "Ocurrió un error al Validar los requisitos del Taller" + vbCrLf + "NO existe la Validación de Inscribir en Mapa Curricular"
                            Else
                                MessageBox.Show("Ocurrió un error al Validar los requisitos del Taller." + vbCrLf + "NO existe la Validación de Inscribir en Mapa Curricular", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            End If

                            Return False
                        ElseIf inscribeXMapa = 0 Then

                            If inscribe_x_programa_taller Then
                                If Validar_Inscribir_Tercera_Vez_Solo_Taller(clave_unica, ciclo_inscribir, periodo_inscribir, clave_materia, es_web, msg_error, Me.grupo) Then
                                    Dim dt_datos_talleres As DataTable = Regresa_Talleres_Inscritos_TE(clave_carrera, clave_unica, plan)
                                    If clave_carrera = "003" Then
                                        Return CASO_Inscripcion_TallerxRPE_Diferente(rpe_profesor, dt_datos_talleres, clave_carrera, es_web, msg_error, Me.grupo)
                                    Else
                                        Return True
                                    End If
                                Else
                                    Return False
                                End If
                            Else
                                If (es_web) Then
                                    msg_error = "La INSCRIPCIÓN de TALLERES se realizará en una fecha o programa diferente"
                                Else
                                    MessageBox.Show("La INSCRIPCIÓN de TALLERES se realizará en una fecha o programa diferente", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                End If
                                Return False
                            End If

                        End If

                    End If
                Else
                    Return True
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Returns the mode of the first row whose nivel_materia equals nivel: cupo_total_activo 0
    ''' gives INTERMEDIO, any other value TOTAL. For example, rows (nivel_materia 2, cupo 0) and
    ''' (nivel_materia 3, cupo 1) give INTERMEDIO for nivel 2 and TOTAL for nivel 3. A missing
    ''' table, a level with no row, or an error also ends at INTERMEDIO.
    ''' </summary>
    Private Function Busca_Cupo_Activo(DT_cupos As DataTable, nivel As Short) As CUPOS
        Try
            If DT_cupos IsNot Nothing AndAlso DT_cupos.Rows.Count > 0 Then
                For indice As Short = 0 To DT_cupos.Rows.Count - 1
                    If nivel = DT_cupos.Rows(indice)("nivel_materia") Then
                        If DT_cupos.Rows(indice)("cupo_total_activo") = 0 Then
                            Return CUPOS.INTERMEDIO
                        Else
                            Return CUPOS.TOTAL
                        End If

                    End If
                Next
            End If
        Catch ex As Exception
            ' Errors appear as a dialog on the desktop only.
            If Not es_web Then MessageBox.Show(ex.ToString)
        End Try
        Return CUPOS.INTERMEDIO
    End Function

    ''' <summary>
    ''' Returns True when clave_materia matches a row of the career's workshop list. It then sets
    ''' obj_cupos from the capacity row for that workshop's own level, taken from the list's nivel
    ''' column; the nivel argument only serves the early exit for career "003".
    ''' </summary>
    Private Function Busca_Materia_Taller(clave_materia As String, carrera As String, clave_unica As String, plan As Short, ciclo As String, periodo As String, ByRef obj_cupos As CUPOS, DT_talleres As DataTable, _
                                          ByRef msg_error As String, nivel As Short) As Boolean
        Try
            ' A level-10 subject in career "003" is treated as not a workshop, so the public
            ' methods allow it without the later rules.
            If nivel = 10 AndAlso carrera = "003" Then
                Return False
            End If

            ' Read before the scan even when no subject will match. It returns Nothing when the
            ' career has no capacity rows or the read fails, and Busca_Cupo_Activo turns that into
            ' INTERMEDIO.
            Dim DT_cupos As DataTable = Regresa_CupoActivo_TE(carrera, ciclo, periodo)
            If DT_talleres IsNot Nothing AndAlso DT_talleres.Rows.Count > 0 Then
                For indice As Short = 0 To DT_talleres.Rows.Count - 1
                    ' The first matching row wins. For example, clave_materia "1234" matching a
                    ' row with nivel 3 selects the capacity mode of level 3.
                    If clave_materia = DT_talleres.Rows(indice)("clave_materia") Then
                        obj_cupos = Busca_Cupo_Activo(DT_cupos, CShort(DT_talleres.Rows(indice)("nivel")))
                        Return True
                    End If
                Next
            End If
        Catch ex As Exception
            ' Thrown on, so that the public methods refuse instead of reading it as no workshop.
            If Not es_web Then MessageBox.Show(ex.ToString)
            Throw
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs the stored procedure Regresa_Solo_Talleres for a three-character career code. It
    ''' returns the result only when the first table has rows and its first cell is not -1; a -1
    ''' there, or no rows, returns Nothing.
    ''' </summary>
    Private Function Regresa_Solo_Talleres_BD(carrera As String) As DataSet
        Dim ds As New DataSet

        Dim cnn As New SqlConnection(My.Settings.conexion)

        Dim da As New SqlDataAdapter("Regresa_Solo_Talleres", cnn)
        da.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
        da.SelectCommand.Parameters.Item("@carrera").Value = carrera
        da.SelectCommand.CommandType = CommandType.StoredProcedure


        Try
            cnn.Open()
            da.Fill(ds)
            da.Dispose()
            cnn.Close()
            ' The AndAlso chain stops before Tables(0) or Rows(0) is read on an empty result.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0) IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(0).Rows(0)(0) <> -1 Then
                Return ds
            Else
                ds = Nothing
            End If
        Catch ex As Exception
            ' Not Nothing, which the callers read as no workshops: a failed read must not allow.
            ds = New DataSet
        End Try
        ' Reached on the Nothing and failure paths; closes the connection if Fill threw after Open
        ' succeeded.
        If (cnn.State = ConnectionState.Open) Then
            cnn.Close()
        End If
        da.Dispose()

        Return ds
    End Function
    ''' <summary>
    ''' Reads up to two distinct active kardex rows of the student's workshop-type subjects for the
    ''' career and plan. Each row carries the level, period, teacher key and the teacher's full name
    ''' joined from three name columns, highest level first. Returns Nothing when there are none.
    ''' </summary>
    Private Function Regresa_Talleres_Inscritos_TE(carrera As String, clave_unica As String, plan As Short) As DataTable

        ' TOP(2) bounds how many earlier teachers CASO_Inscripcion_TallerxRPE_Diferente compares
        ' and lists in its message.
        Dim sql As String = " select distinct top(2) k.clave_materia,  mp.nivel, clave_ciclo_escolar, periodo, k.rpe_profesor, m.nombre as materia, " + _
                    " p.apellido_paterno + ' ' + p.apellido_materno + ' ' + p.nombre as profesor " + _
                    " from kardex k left join materiasxplanestudio mp on k.clave_materia = mp.clave_materia " + _
                    " LEFT JOIN materias m on m.clave_materia = k.clave_materia " + _
                    " left join profesores p on p.rpe_profesor = k.rpe_profesor " + _
                    " where clave_unica = @clave_unica and activo = 1 and cve_carrera = @carrera and cve_plan_estudios = @plan and k.clave_materia in(select clave_materia from materias where " + _
                    " clave_materia <> 1292 and (clave_area = 3 and clave_departamento = 4 and nivel = 0) or (clave_area = 0 and clave_departamento = 0)" + _
                    ") " + _
                    " order by mp.nivel desc, k.clave_materia, clave_ciclo_escolar, periodo, rpe_profesor "

        Dim DT As New DataTable
        Dim cnn As New SqlConnection(My.Settings.conexion)

        Dim da As New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@clave_unica", clave_unica)
        da.SelectCommand.Parameters.AddWithValue("@carrera", carrera)
        ' AddWithValue infers the SQL types from the values, so plan is sent as a Short and the
        ' other keys as strings.
        da.SelectCommand.Parameters.AddWithValue("@plan", plan)

        da.SelectCommand.CommandType = CommandType.Text

        Try
            cnn.Open()
            da.Fill(DT)
            da.Dispose()
            cnn.Close()
            If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                Return DT
            Else
                DT = Nothing
            End If
        Catch ex As Exception
            DT = Nothing
            ' Career "003" reads these rows in its teacher rule, which a failed read must not pass.
            If carrera = "003" Then
                cnn.Close()
                Throw
            End If
        End Try
        If (cnn.State = ConnectionState.Open) Then
            cnn.Close()
        End If
        da.Dispose()

        Return Nothing
    End Function

    ''' <summary>
    ''' Applies a per-career rule against taking a workshop again with an earlier teacher, using the
    ''' rows from Regresa_Talleres_Inscritos_TE; no rows allows. Career "020" compares only the
    ''' first row, and career "003" compares every row. Any other career with rows goes straight to
    ''' the closing refusal, with an empty teacher list.
    ''' </summary>
    Private Function CASO_Inscripcion_TallerxRPE_Diferente(rpe_profesor As String, dt_datos_talleres As DataTable, carrera As String, es_web As Boolean, ByRef msg_error As String, grupo As String) As Boolean
        Dim msg As String = ""

        If dt_datos_talleres IsNot Nothing AndAlso dt_datos_talleres.Rows.Count > 0 Then

            ' Only the first row, the highest level, is compared. A different teacher allows; the
            ' same teacher falls through to the closing message naming that teacher.
            If carrera = "020" Then
                Dim rpe As String = CStr(dt_datos_talleres.Rows(0)("rpe_profesor")).Trim
                If rpe <> rpe_profesor.Trim Then
                    Return True
                End If
                msg = CStr(dt_datos_talleres.Rows(0)("profesor"))
            ElseIf carrera = "003" Then
                Dim rpe As String = ""
                Dim encontrado As Boolean = False
                ' Every row is checked and every teacher name is collected, so the message lists
                ' all earlier teachers even when only one matches. For example, rows with rpe
                ' "101" and "205" and rpe_profesor "205 " trim to a match, which refuses and names
                ' both teachers.
                For indice As Short = 0 To dt_datos_talleres.Rows.Count - 1
                    rpe = CStr(dt_datos_talleres.Rows(indice)("rpe_profesor")).Trim
                    If rpe = rpe_profesor.Trim Then
                        encontrado = True
                    End If
                    If msg = "" Then
                        msg = CStr(dt_datos_talleres.Rows(indice)("profesor"))
                    Else
                        msg &= vbCrLf & CStr(dt_datos_talleres.Rows(indice)("profesor"))
                    End If
                Next
                If encontrado Then

                    If es_web Then
                        msg_error = "NO es posible Inscribirlo, con un profesor que llevó TALLER en 2 oportunidades anteriores." & vbCrLf & vbCrLf & msg
                    Else

                        ' On the desktop only the supervisor group gets a Yes/No dialog that can
                        ' allow the enrollment; any other group gets a notice, and the method
                        ' returns False.
                        If grupo.ToLower <> GRUPO_SUPERVISOR Then
                            MessageBox.Show("NO es posible Inscribirlo, con un profesor que llevó TALLER en 2 oportunidades anteriores." & vbCrLf & vbCrLf & msg, "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Else
                            Dim dr As DialogResult = MessageBox.Show("Ha llevado TALLER en 2 oportunidades anteriores con los siguientes PROFESORES: " & vbCrLf & vbCrLf & msg & vbCrLf & vbCrLf & "¿ Desea inscribirlo aún así ?", "AVISO", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                            If dr = Windows.Forms.DialogResult.Yes Then
                                Return True
                            End If

                        End If

                    End If


                    Return False
                End If
                ' No row had the requested teacher, so the enrollment is allowed.
                Return True
            End If

        Else
            Return True
        End If

        ' Reached by career "020" with the same teacher, and by any career other than "020" and
        ' "003" that has rows. The supervisor dialog here reuses the two-occasions wording.
        If es_web Then
            msg_error = "NO es posible Inscribirlo, con el profesor que llevó TALLER la oportunidad anterior." & vbCrLf & vbCrLf & msg
        Else
            If grupo.ToLower <> GRUPO_SUPERVISOR Then
                MessageBox.Show("NO es posible Inscribirlo, con el profesor que llevó TALLER la oportunidad anterior." & vbCrLf & vbCrLf & msg, "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else

                Dim dr As DialogResult = MessageBox.Show("Ha llevado TALLER en 2 oportunidades anteriores con los siguientes PROFESORES: " & vbCrLf & vbCrLf & msg & vbCrLf & vbCrLf & "¿ Desea inscribirlo aún así ?", "AVISO", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If dr = Windows.Forms.DialogResult.Yes Then
                    Return True
                End If

            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns inscribe_en_mapa from the first row for the career, cycle and period. No row, a
    ''' failed read, or a null value all give -1; CShort throws on a null inside the Try.
    ''' </summary>
    Private Function Regresa_InscribeTallerXMapa_TE(carrera As String, ciclo As String, periodo As String) As Short


        Dim DT As New DataTable
        Dim cnn As New SqlConnection(My.Settings.conexion)
        Dim sql As String = " select inscribe_en_mapa from InscripcionTalleresxMapaxCarrera where clave_carrera = @carrera and clave_ciclo_escolar = @ciclo and periodo = @periodo"
        Dim da As New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@carrera", carrera)
        da.SelectCommand.Parameters.AddWithValue("@ciclo", ciclo)
        da.SelectCommand.Parameters.AddWithValue("@periodo", periodo)


        da.SelectCommand.CommandType = CommandType.Text

        Try
            cnn.Open()
            da.Fill(DT)
            da.Dispose()
            cnn.Close()
            If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                'inscribe_en_mapa 1 : Si
                'inscribe_en_mapa  0 : No
                Return CShort(DT.Rows(0)("inscribe_en_mapa"))
            Else
                DT = Nothing
            End If
        Catch ex As Exception
            DT = Nothing
        End Try
        If (cnn.State = ConnectionState.Open) Then
            cnn.Close()
        End If
        da.Dispose()

        Return -1
    End Function

    ''' <summary>
    ''' Reads every capacity row of the career, ordered by nivel_materia. It returns Nothing on no
    ''' rows or any failure, so capacity problems never refuse an enrollment; they only select
    ''' INTERMEDIO.
    ''' </summary>
    Private Function Regresa_CupoActivo_TE(carrera As String, ciclo As String, periodo As String) As DataTable


        Dim DT As New DataTable
        Dim cnn As New SqlConnection(My.Settings.conexion)
        Dim sql As String = " select * from CupoActivoxNivelxCarrera where clave_carrera = @carrera order by nivel_materia "
        Dim da As New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@carrera", carrera)

        da.SelectCommand.CommandType = CommandType.Text

        Try
            cnn.Open()
            da.Fill(DT)
            da.Dispose()
            cnn.Close()
            If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                Return DT
            Else
                DT = Nothing
            End If
        Catch ex As Exception
            DT = Nothing
        End Try
        If (cnn.State = ConnectionState.Open) Then
            cnn.Close()
        End If
        da.Dispose()

        Return Nothing
    End Function


    'VALIDACION DE PoderInscribirTalleroCercera
    Private Function Validar_Inscribir_Tercera_Vez_Solo_Taller(clave As String, ciclo As String, periodo As String, clave_materia As String, es_web As Boolean, ByRef msg_error As String, grupo As String) As Boolean

        ' Only a student with authorization type 1 for this subject in the cycle and period is
        ' restricted. For that student, any other subject already enrolled in the same cycle and
        ' period refuses the workshop, unless a desktop supervisor answers Yes. No authorization,
        ' or no other subjects, returns True.
        If Consulta_Autorizaciones_Materias_BD(clave, ciclo, periodo, clave_materia) Then
            Dim DT_materias As DataTable = Buscar_MateriasInscritas_TE(clave, ciclo, periodo, clave_materia)
            If DT_materias IsNot Nothing AndAlso DT_materias.Rows.Count > 0 Then
                Dim nombres_mat As String = ""
                For ind As Short = 0 To DT_materias.Rows.Count - 1
                    ' Each name is followed by a newline, so the listed subjects in the message
                    ' end with a line break before "para poder inscribir".
                    nombres_mat &= (DT_materias.Rows(ind)("nombre") & ControlChars.NewLine)
                Next

                ' grupo is lowercased first, as in CASO_Inscripcion_TallerxRPE_Diferente. Only a
                ' supervisor on the desktop gets the Yes/No override; in web mode a supervisor
                ' receives the same message as everyone else.
                If grupo.ToLower = GRUPO_SUPERVISOR Then

                    If es_web Then
                        msg_error = "Cuando tienes Autorización de llevar por 3ra. vez un TALLER," & vbCrLf & "NO es posible que inscribir otras materias." & vbCrLf & vbCrLf & "Favor de darlas de baja: " & nombres_mat & " para poder inscribir el TALLER."
                    Else
                        Dim dr As DialogResult = MessageBox.Show("Tienes Autorización de llevar por 3ra. vez un TALLER," & vbCrLf & "Y no sería posible inscribir otras materias." & vbCrLf & vbCrLf & "Aún así, ¿ Deseas inscribir el TALLER ?", "AVISO", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                        If dr = Windows.Forms.DialogResult.Yes Then
                            Return True
                        End If

                    End If

                Else
                    If es_web Then
                        msg_error = "Cuando tienes Autorización de llevar por 3ra. vez un TALLER," & vbCrLf & "NO es posible que inscribir otras materias." & vbCrLf & vbCrLf & "Favor de darlas de baja: " & nombres_mat & " para poder inscribir el TALLER."
                    Else
                        MessageBox.Show("Cuando tienes Autorización de llevar por 3ra. vez un TALLER," & vbCrLf & "NO es posible que inscribir otras materias." & vbCrLf & vbCrLf & "Favor de darlas de baja: " & nombres_mat & " para poder inscribir el TALLER.", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                End If


                ' Reached by every path except a desktop supervisor answering Yes.
                Return False
            End If
        End If


        Return True
    End Function
    ''' <summary>
    ''' Lists the distinct subjects, with their names, that the student is enrolled in for the cycle
    ''' and period, leaving out clave_materia. Returns Nothing when there are none.
    ''' </summary>
    Private Function Buscar_MateriasInscritas_TE(clave As String, ciclo As String, periodo As String, clave_materia As String) As DataTable


        Dim DT As New DataTable
        Dim cnn As New SqlConnection(My.Settings.conexion)

        Dim sql As String = " select distinct ai.clave_materia, m.nombre from AlumnosInscripciones ai left join materias m on ai.clave_materia = m.clave_materia " & _
                                    " where clave_unica = @clave and clave_ciclo_escolar = @ciclo and periodo = @periodo and ai.clave_materia <> @clave_materia"
        Dim da As New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@clave", clave)
        da.SelectCommand.Parameters.AddWithValue("@ciclo", ciclo)
        da.SelectCommand.Parameters.AddWithValue("@periodo", periodo)
        da.SelectCommand.Parameters.AddWithValue("@clave_materia", clave_materia)


        da.SelectCommand.CommandType = CommandType.Text

        Try
            cnn.Open()
            da.Fill(DT)
            da.Dispose()
            cnn.Close()
            If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                Return DT
            Else
                DT = Nothing
            End If
        Catch ex As Exception
            ' A failed read is thrown on, not read as no other subjects.
            cnn.Close()
            Throw
        End Try
        If (cnn.State = ConnectionState.Open) Then
            cnn.Close()
        End If
        da.Dispose()

        Return Nothing
    End Function
    ''' <summary>
    ''' The procedure receives no subject, so the subject and authorization type 1 are matched in
    ''' code against the second result set. A clave that cannot convert to Int, or a reply with
    ''' fewer than two result sets, throws inside the Try. Either case, like any failed call, is
    ''' thrown on to the public methods, whose Catch refuses the enrollment.
    ''' </summary>
    Private Function Consulta_Autorizaciones_Materias_BD(clave As String, ciclo As String, periodo As String, clave_materia As String) As Boolean
        Dim ds As New DataSet

        Dim cnn As New SqlConnection(My.Settings.conexion)

        Dim da As New SqlDataAdapter("Consulta_Autorizaciones_Materias2", cnn)
        da.SelectCommand.Parameters.Add("@clave", SqlDbType.Int, 7)
        da.SelectCommand.Parameters.Item("@clave").Value = clave
        da.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        da.SelectCommand.Parameters.Item("@ciclo").Value = ciclo


        da.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        da.SelectCommand.Parameters.Item("@periodo").Value = periodo

        da.SelectCommand.CommandType = CommandType.StoredProcedure


        Try
            cnn.Open()
            da.Fill(ds)
            da.Dispose()
            cnn.Close()
            If ds IsNot Nothing AndAlso ds.Tables(1) IsNot Nothing AndAlso ds.Tables(1).Rows.Count > 0 Then
                For ind As Short = 0 To ds.Tables(1).Rows.Count - 1
                    ' The first row for this subject with authorization type 1 returns True; a row
                    ' for the subject with another type does not count. For example, rows (1234,
                    ' type 2) and (1234, type 1) return True at the second row.
                    If ds.Tables(1).Rows(ind)("clave_materia") = clave_materia AndAlso ds.Tables(1).Rows(ind)("clave_tipo_autorizacion") = 1 Then
                        Return True
                    End If
                Next
            Else
                ds = Nothing
            End If
        Catch ex As Exception
            cnn.Close()
            Throw
        End Try
        If (cnn.State = ConnectionState.Open) Then
            cnn.Close()
        End If
        da.Dispose()

        ' No matching row, or an empty second result set, returns False, and the third-attempt
        ' rule then allows the workshop.
        Return False
    End Function

End Class
