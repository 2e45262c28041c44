Imports bdParlamento
Imports tsl5
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses

Partial Public Class GeneraXHTMLPicadasEF

    ''' <summary>
    ''' Queues a support e-mail describing the exception; it is stored as a CORREOS row, not sent
    ''' here.
    ''' </summary>
    Public Shared Sub GeneraRegistroCorreoExcepcion(ByVal bd As bdParlamento.parlamentoEntities, ByVal ex As Exception, ByVal Rutina As String)
        Try
            ' With no context supplied, a new connection is opened so the error can still be
            ' recorded.
            If bd Is Nothing Then bd = Utilidades.NuevaConexion(Utilidades.ObtieneCBD(), NivelLogs.Debug)
            Dim Cuerpo As String = "Usuario: " & Utilidades.Usuario & vbNewLine
            Dim Traza As String = "Tipo excepción: " & ex.ToString & vbNewLine
            Dim extemp As Exception = ex
            ' Walks the InnerException chain outermost first, appending each stack trace; the loop
            ' body runs at least once.
            Do
                Traza = Traza & extemp.StackTrace & vbNewLine
                extemp = extemp.InnerException
            Loop While Not IsNothing(extemp)
            If Traza <> "" Then Cuerpo = Cuerpo & vbNewLine & "StackTrace: " & Traza
            ' First throws if no account has this code, so the e-mail is never queued without a
            ' sender account.
            Dim cuenta As CUENTASCORREO = (From c In bd.CUENTASCORREO Where c.CODIGO = "JALBEREN").First
            GeneraRegistroCorreo(bd, "Mensaje Automático. Error en " & Rutina, Cuerpo, cuenta, "soporte@proveedor.example")
        Catch ex1 As Exception
            Throw ex1
        End Try
    End Sub
    Friend Shared Sub GeneraRegistroCorreo(ByVal bd As parlamentoEntities, ByVal Asunto As String, ByVal Cuerpo As String, ByVal cuenta As CUENTASCORREO, ByVal Destinatario As String)
        Try
            Dim c As New CORREOS() With
            {.ASUNTO = Asunto, .CUERPO = Cuerpo, .DESTINATARIO = Destinatario, .DIRECCIONRESPUESTA = cuenta.REMITENTE,
            .FECHACREACION = Utilidades.AhoraOracle(bd), .IDCUENTA = cuenta.IDCUENTA, .REMITENTE = cuenta.REMITENTE}
            ' The e-mail is saved through a context of its own, so the caller's pending changes
            ' are neither committed with it nor make its save fail. Add does not load its tables.
            Using bdCorreo = Utilidades.NuevaConexion(Utilidades.ObtieneCBD(), NivelLogs.Debug)
                bdCorreo.Add(c)
                bdCorreo.SaveChanges()
            End Using
        Catch ex As Exception
            System.Diagnostics.Debug.Write(ex.Message)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Drops the colons and scales the digits, so 08:30:00 gives 83000 / 10000 = 8.3; minutes
    ''' become decimal digits rather than a fraction of an hour.
    ''' </summary>
    Private Function Fhad(ByVal Hora As TimeSpan) As Double
        Try
            Return Double.Parse(Hora.ToString.Replace(":", "")) / 10000
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Private Function Fdah(ByVal HoraDouble As Double) As TimeSpan
        Try
            Dim Resultado As TimeSpan
            Return Resultado
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Private Function MaxHora(ByVal Hora1 As TimeSpan, ByVal Hora2 As TimeSpan) As TimeSpan
        Try
            ' On equal values Hora2 is returned.
            If Hora1 > Hora2 Then Return Hora1 Else Return Hora2
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Function
        End Try
    End Function
    Private Function MinHora(ByVal Hora1 As TimeSpan, ByVal Hora2 As TimeSpan) As TimeSpan
        Try
            If Hora1 < Hora2 Then Return Hora1 Else Return Hora2
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Function
        End Try
    End Function

    Private Sub Datostot(ByVal BloquesPlantilla As List(Of BloquesXHTML), ByVal Horario As HORARIOSPERSONAS)

        'PoneParametro DATOSTOT
        Try
            Dim param As New List(Of ParametroXHTML)
            Dim para As ParametroXHTML

            para = New ParametroXHTML
            para.Codigo = "$001"
            'Poner horas realizadas en formato horas:minutos
            para.Valor = (Horatrat.Days * 24 + Horatrat.Hours).ToString & ":" & Horatrat.Minutes.ToString.PadLeft(2, "0")
            param.Add(para)

            para = New ParametroXHTML
            para.Codigo = "$002"
            'Poner horas de trabajo en formato horas:minutos
            para.Valor = (Htrat.Days * 24 + Htrat.Hours).ToString & ":" & Htrat.Minutes.ToString.PadLeft(2, "0")
            ' For a negative TimeSpan every component is negative, so without Abs -1 h 30 min
            ' would read "-1:-30"; this rebuilds it as "-1:30".
            If Htrat < HoraCero Then para.Valor = "-" & Math.Abs(Htrat.Days * 24 + Htrat.Hours).ToString & ":" & Math.Abs(Htrat.Minutes).ToString.PadLeft(2, "0")
            param.Add(para)

            If Not Horario.HORAEXTRACOMPENSAMES Then
                ' This assignment changes the field itself, so $101 and the balance below also use
                ' zero.
                Horabont = HoraCero 'si no se hace costion por meses el resumen tiene que salir en cero
            End If
            para = New ParametroXHTML
            para.Codigo = "$003"
            'Poner BONT diario en formato horas:minutos
            para.Valor = (Horabont.Days * 24 + Horabont.Hours).ToString & ":" & Horabont.Minutes.ToString.PadLeft(2, "0")
            param.Add(para)

            para = New ParametroXHTML
            para.Codigo = "$004"
            'Poner BONT Guatemala diario en formato horas:minutos
            para.Valor = (Horabonguat.Days * 24 + Horabonguat.Hours).ToString & ":" & Horabonguat.Minutes.ToString.PadLeft(2, "0")
            param.Add(para)

            para = New ParametroXHTML
            '"verde si hay BONT"
            para.Codigo = "$101"
            para.Valor = "" 'Antiguamente estas banderas se poniían en Asistencias.condiciones. En vez de N_extras_compensadas se pone BONT
            If Horabont > HoraCero Then
                para.Valor = "verde"
            End If
            param.Add(para)

            para = New ParametroXHTML
            '"verde si hay BONT Guat"
            para.Codigo = "$102"
            para.Valor = "" 'Antiguamente estas banderas se poniían en Asistencias.condiciones. En vez de N_extras_compensadas se pone BONT
            If Horabonguat > HoraCero Then
                para.Valor = "verde"
            End If
            param.Add(para)

            para = New ParametroXHTML
            para.Codigo = "$005"
            'Poner saldo diario en formato horas:minutos
            Saldoa = Htrat + Htratat - Horatrat + Horabont
            'Poner saldo diario en formato horas:minutos
            para.Valor = (Saldoa.Days * 24 + Saldoa.Hours).ToString & ":" & Math.Abs(Saldoa.Minutes).ToString.PadLeft(2, "0")
            ' When the hour part is zero, -30 min would read "0:30" with no sign; the leading
            ' minus is restored here.
            If Saldoa < HoraCero Then para.Valor = "-" & Math.Abs(Saldoa.Days * 24 + Saldoa.Hours).ToString & ":" & Math.Abs(Saldoa.Minutes).ToString.PadLeft(2, "0")
            param.Add(para)

            para = New ParametroXHTML
            '"rojo si hay Saldo negativo"
            para.Codigo = "$100"
            para.Valor = "" 'Antiguamente estas banderas se poniían en Asistencias.condiciones. En vez de N_extras_compensadas se pone BONT
            ' Saldoa must be computed before this flag, which marks only a strictly negative
            ' balance.
            If Saldoa < HoraCero Then
                para.Valor = "rojo"
            End If
            param.Add(para)

            para = New ParametroXHTML
            para.Codigo = "$006"
            'Poner jornada en formato horas:minutos
            para.Valor = "-" & Math.Abs(Horainct.Days * 24 + Horainct.Hours).ToString & ":" & Math.Abs(Horainct.Minutes).ToString.PadLeft(2, "0")
            If Horainct = HoraCero Then para.Valor = (Horainct.Days * 24 + Horainct.Hours).ToString & ":" & Math.Abs(Horainct.Minutes).ToString.PadLeft(2, "0")
            param.Add(para)


            para = New ParametroXHTML
            para.Codigo = "$007"
            'Poner horas adicionales trabajadas en formato horasminutos
            para.Valor = (Htratat.Days * 24 + Htratat.Hours).ToString & ":" & Htratat.Minutes.ToString.PadLeft(2, "0")
            param.Add(para)

            para = New ParametroXHTML
            para.Codigo = "$009"
            para.Valor = Math.Abs(Horascursot.Days * 24 + Horascursot.Hours).ToString & ":" & Math.Abs(Horascursot.Minutes).ToString.PadLeft(2, "0")
            param.Add(para)

            para = New ParametroXHTML
            para.Codigo = "$010"
            para.Valor = (Horainasist.Days * 24 + Horainasist.Hours).ToString & ":" & Math.Abs(Horainasist.Minutes).ToString.PadLeft(2, "0")
            If Horainasist < HoraCero Then para.Valor = "-" & Math.Abs(Horainasist.Days * 24 + Horainasist.Hours).ToString & ":" & Math.Abs(Horainasist.Minutes).ToString.PadLeft(2, "0")
            param.Add(para)

            AñadeBloque(BloquesPlantilla, "DATOSTOT", param, 11)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying the message and stack trace as text.
            Throw New Exception(ex.Message & ex.StackTrace)
        End Try
    End Sub
End Class
