' Builds the placeholder lists for the header blocks and the daily row of an XHTML document, and
' hands each list with a block name to AñadeBloque. Each list pairs codes such as "$001" with
' text, and some text has accented letters turned into entities. Cabedepa, Cabenomb and Cabefech
' take their data as arguments. Datoshor reads class-level TimeSpan fields and the Inci text, so
' those must hold the day's figures before it is called. The block methods catch any exception,
' show its message and return without adding the block, while the two database lookups let
' exceptions reach the caller.
Imports tsl5
Imports bdParlamento
Partial Public Class GeneraXHTMLPicadasEF
    ''' <summary>
    ''' Saturday and Sunday return True without a query; other days count FIESTAS rows whose FECHA
    ''' equals Fecha exactly, so a time part on either side prevents a match.
    ''' </summary>
    Private Function EsFiestaSabadoDomingo(bd As parlamentoEntities, Fecha As Date) As Boolean
        Try
            If (Fecha.DayOfWeek = DayOfWeek.Sunday Or Fecha.DayOfWeek = DayOfWeek.Saturday) Then
                Return True
            ElseIf bd.FIESTAS.Where(Function(x) x.FECHA = Fecha).Count > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The times of the schedule and turn on Fecha: the row whose dates cover it, else the row
    ''' without dates.
    ''' </summary>
    Private Function CargaHorario(bd As parlamentoEntities, IDHORARIO As Integer?, IdTurno As Integer?, Fecha As Date) As EXCEPCIONESHORARIOS
        ' The filter runs in the database, and the rows are then loaded so the date test and the
        ' fallback both work in memory over the same list.
        Dim Excepciones = bd.EXCEPCIONESHORARIOS.Where(Function(x) x.IDHORARIO = IDHORARIO And x.IDTURNO = IdTurno).ToList
        ' A row with a Nothing start or end date gives a Nothing comparison, which the Where
        ' treats as False, so undated rows never match here; if several dated rows cover Fecha,
        ' the first in list order wins.
        Dim Excepcion = (From x In Excepciones Where x.FECHAINICIO <= Fecha And x.FECHAFIN >= Fecha).FirstOrDefault
        ' First throws InvalidOperationException when no row covers Fecha and no row has a Nothing
        ' FECHAINICIO, so the caller gets an exception rather than Nothing.
        If Excepcion Is Nothing Then Excepcion = Excepciones.First(Function(x) x.FECHAINICIO Is Nothing)
        Return Excepcion
    End Function

    Private Sub Cabedepa(ByVal BloquesPlantilla As List(Of BloquesXHTML), ByVal Departamento As String)
        Try
            Dim LParam As New List(Of ParametroXHTML)
            Dim p As New ParametroXHTML
            p.Codigo = "$001"
            ' Ampersands and angle brackets are escaped first, then these twelve Spanish letters
            ' become entities. Every other character goes into the XHTML unchanged.
            p.Valor = Departamento.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("á", "&aacute;").Replace("Á", "&Aacute;").Replace(
                        "é", "&eacute;").Replace("É", "&Eacute;").Replace("í", "&iacute;").Replace(
                        "Í", "&Iacute;").Replace("ó", "&oacute;").Replace("Ó", "&Oacute;").Replace("ú", "&uacute;").Replace(
                        "Ú", "&Uacute;").Replace("ñ", "&ntilde;").Replace("Ñ", "&Ntilde;")
            LParam.Add(p)
            ' In every block call in this class the last argument equals the number of parameters
            ' minus one: one here and 0 passed, three in Cabenomb and 2, two in Cabefech and 1,
            ' eighteen in Datoshor and 17.
            AñadeBloque(BloquesPlantilla, "CABEDEPA", LParam, 0)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub Cabenomb(ByVal BloquesPlantilla As List(Of BloquesXHTML), Persona As PERSONAS)
        Try
            Dim LParam As New List(Of ParametroXHTML)
            Dim p As New ParametroXHTML
            p.Codigo = "$001"
            ' Only the same twelve letters become entities; ampersands and angle brackets are left
            ' as they are, and a Nothing name throws, which the Catch turns into a message with no
            ' CABENOMB block added.
            p.Valor = Persona.APELLIDOSNOMBRE.Replace("á", "&aacute;").Replace("Á", "&Aacute;").Replace(
                "é", "&eacute;").Replace("É", "&Eacute;").Replace("í", "&iacute;").Replace(
                "Í", "&Iacute;").Replace("ó", "&oacute;").Replace("Ó", "&Oacute;").Replace("ú", "&uacute;").Replace(
                "Ú", "&Uacute;").Replace("ñ", "&ntilde;").Replace("Ñ", "&Ntilde;")
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$002"
            ' The NIF goes unescaped into both $002 and $020.
            p.Valor = Persona.NIF
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$020"
            p.Valor = Persona.NIF
            LParam.Add(p)
            AñadeBloque(BloquesPlantilla, "CABENOMB", LParam, 2)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub Cabefech(ByVal BloquesPlantilla As List(Of BloquesXHTML), ByVal fecha As Date, ByVal Nif As String)
        Try
            Dim LParam As New List(Of ParametroXHTML)
            Dim p As New ParametroXHTML
            p.Codigo = "$001"
            ' Day and month are zero-padded to two digits and the year is not padded; day 5, month
            ' 3 gives "05/03/", then the year, a space and the class-level Maota text.
            p.Valor = fecha.Day.ToString.PadLeft(2, "0") & "/" & fecha.Month.ToString.PadLeft(
                        2, "0") & "/" & fecha.Year.ToString & " " & Maota
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$020"
            p.Valor = Nif
            LParam.Add(p)
            AñadeBloque(BloquesPlantilla, "CABEFECH", LParam, 1)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub Datoshor(ByVal BloquesPlantilla As List(Of BloquesXHTML), ByVal Nif As String, ByVal Fecha As Date)
        Try
            ' All eighteen parameters are built from class fields except $020 and $001, which come
            ' from the arguments.
            Dim LParam As New List(Of ParametroXHTML)
            Dim p As ParametroXHTML
            Dim ValorHor As String = ""
            p = New ParametroXHTML
            p.Codigo = "$020"
            p.Valor = Nif
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$001"
            p.Valor = Fecha.Day.ToString.PadLeft(2, "0") & "/" & Fecha.Month.ToString.PadLeft(
                       2, "0") & "/" & Fecha.Year.ToString
            LParam.Add(p)
            p = New ParametroXHTML
            ' Only Hours and Minutes are used, so whole days are dropped: 25 h 10 min becomes
            ' "01:10".
            ValorHor = HOR.Hours.ToString.PadLeft(2, "0") & ":" & HOR.Minutes.ToString.PadLeft(2,
                                                                                               "0")
            ' In a negative TimeSpan both Hours and Minutes are negative, so their absolute values
            ' get a single "-" in front: −1 h 30 min becomes "-01:30". The same pattern is used
            ' for $003, $005, $006, $014, $010 and $011: format, fix the sign, then leave the cell
            ' empty at HoraCero.
            If HOR < HoraCero Then
                ValorHor = "-" & Math.Abs(HOR.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(
                    HOR.Minutes).ToString.PadLeft(2, "0")
            End If
            If HOR = HoraCero Then
                ValorHor = ""
            End If
            p.Codigo = "$002"
            p.Valor = ValorHor
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$003"
            ValorHor = Hora.Hours.ToString.PadLeft(2, "0") & ":" & Hora.Minutes.ToString.PadLeft(2,
                                                                                                "0")
            If Hora < HoraCero Then
                ValorHor = "-" & Math.Abs(Hora.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(
                    Hora.Minutes).ToString.PadLeft(2, "0")
            End If
            If Hora = HoraCero Then
                ValorHor = ""
            End If
            p.Valor = ValorHor
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$004"
            ' Inci can be Nothing, and then $004 stays Nothing unless the absence check below sets
            ' it.
            p.Valor = Inci
            If Not Inci Is Nothing Then
                p.Valor = Inci.Replace("á", "&aacute;").Replace("Á", "&Aacute;").Replace(
                    "é", "&eacute;").Replace("É", "&Eacute;").Replace("í", "&iacute;").Replace(
                    "Í", "&Iacute;").Replace("ó", "&oacute;").Replace("Ó", "&Oacute;").Replace("ú", "&uacute;").Replace(
                    "Ú", "&Uacute;").Replace("ñ", "&ntilde;").Replace("Ñ", "&Ntilde;")
            End If
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$005"
            ValorHor = Horatra.Hours.ToString.PadLeft(2, "0") & ":" & Horatra.Minutes.ToString.PadLeft(
                2, "0")
            If Horatra < HoraCero Then
                ValorHor = "-" & Math.Abs(Horatra.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(
                    Horatra.Minutes).ToString.PadLeft(2, "0")
            End If
            If Horatra = HoraCero Then
                ValorHor = ""
            End If
            p.Valor = ValorHor
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$006"
            ValorHor = Htra.Hours.ToString.PadLeft(2, "0") & ":" & Htra.Minutes.ToString.PadLeft(
                2, "0")
            If Htra < HoraCero Then
                ValorHor = "-" & Math.Abs(Htra.Hours).ToString.PadLeft(2, "0") & ":" &
                    Math.Abs(Htra.Minutes).ToString.PadLeft(2, "0")
            End If
            If Htra = HoraCero Then
                ValorHor = ""
            End If
            p.Valor = ValorHor
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$007"
            ' $007, $008 and $013 have no sign branch, so a negative value keeps both parts
            ' negative, such as "-1:-30".
            ValorHor = Horabon.Hours.ToString.PadLeft(2, "0") & ":" & Horabon.Minutes.ToString.PadLeft(
                2, "0")
            If Horabon = HoraCero Then
                ValorHor = ""
            End If
            p.Valor = ValorHor
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$008"
            ValorHor = Horabongua.Hours.ToString.PadLeft(2, "0") & ":" & Horabongua.Minutes.ToString.PadLeft(
                2, "0")
            If Horabongua = HoraCero Then
                ValorHor = ""
            End If
            p.Valor = ValorHor
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$014"
            ValorHor = Horainasis.Hours.ToString.PadLeft(2, "0") & ":" & Horainasis.Minutes.ToString.PadLeft(
                2, "0")
            If Horainasis < HoraCero Then
                ValorHor = "-" & Math.Abs(Horainasis.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(
                    Horainasis.Minutes).ToString.PadLeft(2, "0")
            End If
            If Horainasis = HoraCero Then
                ValorHor = ""
            End If
            p.Valor = ValorHor
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$101"
            p.Valor = ""
            ' $101 and $102 become "verde" only when their value is above HoraCero. Equal or lower
            ' values leave them empty.
            If Horabon > HoraCero Then
                p.Valor = "verde"
            End If
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$102"
            p.Valor = ""
            If Horabongua > HoraCero Then
                p.Valor = "verde"
            End If
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$009"
            ValorHor = Dif.Hours.ToString.PadLeft(2, "0") & ":" & Dif.Minutes.ToString.PadLeft(
                2, "0")
            If Dif < HoraCero Then
                ' Dif is negated through its ticks to a positive span before formatting, which
                ' gives the same "-hh:mm" form as the other fields.
                Dim TS As TimeSpan = New TimeSpan(Dif.Ticks * -1)
                ValorHor = "-" & Math.Abs(TS.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(
                    TS.Minutes).ToString.PadLeft(2, "0")
            End If
            If Dif = HoraCero Then
                ValorHor = ""
            End If
            p.Valor = ValorHor
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$010"
            ValorHor = Horainc.Hours.ToString.PadLeft(2, "0") & ":" & Horainc.Minutes.ToString.PadLeft(
                2, "0")
            If Horainc < HoraCero Then
                ValorHor = "-" & Math.Abs(Horainc.Hours).ToString.PadLeft(2, "0") & ":" &
                    Math.Abs(Horainc.Minutes).ToString.PadLeft(2, "0")
            End If
            If Horainc = HoraCero Then
                ValorHor = ""
            End If
            p.Valor = ValorHor
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$011"
            ValorHor = Htratar.Hours.ToString.PadLeft(2, "0") & ":" & Htratar.Minutes.ToString.PadLeft(
                2, "0")
            If Htratar < HoraCero Then
                ValorHor = "-" & Math.Abs(Htratar.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(
                    Htratar.Minutes).ToString.PadLeft(2, "0")
            End If
            If Htratar = HoraCero Then
                ValorHor = ""
            End If
            p.Valor = ValorHor
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$012"
            ' $012 is always sent empty.
            p.Valor = ""
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$013"
            ValorHor = Horascurso.Hours.ToString.PadLeft(2, "0") & ":" & Horascurso.Minutes.ToString.PadLeft(
                2, "0")
            If Horascurso = HoraCero Then
                ValorHor = ""
            End If
            p.Valor = ValorHor
            LParam.Add(p)
            p = New ParametroXHTML
            p.Codigo = "$100"
            p.Valor = ""
            ' $100 starts as "rojo" under the same condition that makes $101 "verde", and the
            ' absence check below can also set it.
            If Horabon > HoraCero Then
                p.Valor = "rojo"
            End If
            LParam.Add(p)
            '----- Control de ausencia por acumulación horaria
            If Inci Is Nothing Then
                ' The shared Inci field is set to "" so the Trim calls below cannot throw. VB's
                ' And does not short-circuit, so every part of the condition is evaluated. The
                ' field keeps "" after the call.
                Inci = ""
            End If
            ' The row is flagged when Dif is exactly the negation of a nonzero Horatra, Htratar
            ' equals HoraCero, and Inci is not one of the two exempt labels. For example, Horatra
            ' 7:30 with Dif −7:30 is flagged. The test uses the raw Inci, not the escaped $004
            ' value, so the Ó in the label can match.
            If -Horatra = Dif And Horatra <> HoraCero And Htratar = HoraCero And
                Not Inci.Trim = "AUSENCIA POR ACUMULACIÓN HORARIA" And Not Inci.Trim = "HORAS RECUPERABLES INASISTENCIA" Then
                ' LParam holds references, so changing Valor on the item found by code changes
                ' what AñadeBloque receives and replaces the escaped incident text. The new texts
                ' have no accented letters, so no escaping is needed.
                LParam.Where(Function(x) x.Codigo = "$004").First.Valor = "AUSENTE"
                If Hora <> HoraCero Then
                    ' When Hora is not HoraCero, "FALTA PICADAS" replaces "AUSENTE".
                    LParam.Where(Function(x) x.Codigo = "$004").First.Valor = "FALTA PICADAS"
                End If
                LParam.Where(Function(x) x.Codigo = "$100").First.Valor = "rojo"
            End If
            '----- Fin control de ausencia por acumulación horaria
            AñadeBloque(BloquesPlantilla, "DATOSHOR", LParam, 17)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
