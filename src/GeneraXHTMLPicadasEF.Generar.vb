Imports System.Windows
Imports bdParlamento
Imports tsWPF
Imports System.Data.Objects.DataClasses
Imports tsl5
Imports DevExpress.Office.Utils
Imports DevExpress.XtraPrinting.NativeFormat
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraPrinting
Imports System.Data.Objects
Imports System.Globalization.CultureInfo
Imports tsl5.Extensiones
Imports System.IO
Imports DevExpress.Xpf.Core

Partial Public Class GeneraXHTMLPicadasEF

    ''' <summary>
    ''' Walks each listable person day by day from FechaInicio to FechaFin and builds template
    ''' blocks and ListadoDePicadas. With ActualizoMes it stores HORASMES and HORASEXTRAS. It writes
    ''' an XHTML listing, or with Incumplimiento an Xls of persons with a negative shortfall. Every
    ''' failure leaves as a new Exception carrying only the message.
    ''' </summary>
    Function Generar(ByVal bd As parlamentoEntities, FechaInicio As Date, FechaFin As Date, ActualizoMes As Boolean, ListadoPersonas As List(Of PERSONAS), FicheroDestino As String, Optional Background As Boolean = True, Optional Incumplimiento As Boolean = False) As ListadoPicadasEntreFechas

        ' Everything below runs inside this Try, including the per-person and per-day work, so any
        ' exception reaches the Catch at the end. The Catch closes the splash and queues an error
        ' e-mail before rethrowing. GeneraRegistroCorreoExcepcion rethrows its own failures, so if
        ' queuing the e-mail fails, that exception leaves the Catch in place of the original one.
        Try

            ' The check runs before filtering on LISTABLEPARAELHORARIO, so a list with no listable
            ' person passes and produces empty output. The message text is compared in the Catch
            ' and must stay identical.
            If ListadoPersonas.Count = 0 Then
                ' A Nothing ListadoPersonas fails one step earlier, on Count, with a
                ' NullReferenceException; that error has different text and so is e-mailed. This
                ' throw also passes through the Catch, which recognises its exact message, skips
                ' the e-mail and rethrows the same text.
                Throw New System.Exception("Antes debe seleccionar una persona")
            End If

            ' The splash only shows in foreground runs and is closed on both the success and the
            ' error path.
            If Background = False AndAlso DXSplashScreen.IsActive = False Then
                ' Show is called only when no splash is already active, so a splash opened by the
                ' caller stays as it is. Background also gates the per-person SetState and both
                ' Close calls, so a background run never touches the splash.
                DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, owner:=Nothing,
                       closingMode:=SplashScreenClosingMode.Default)
            End If

            ' A fresh block list per call keeps blocks from an earlier call out of this file.
            ' Other members this method reads are not reset here and carry over between calls on
            ' the same instance, among them LisDep, Primera, ListadoDePicadas and the running
            ' totals.
            BloquesPlantilla = New List(Of BloquesXHTML)

            ' Indexed by DayOfWeek, where Sunday is 0.
            Dim y(6)
            ' Dim y(6) declares seven untyped slots, 0 to 6, so every DayOfWeek value has a name.
            ' These names feed the Maota labels of the morning and afternoon rows; a Friday
            ' afternoon row, for example, gets "TARDE Viernes".
            y(0) = "Domingo"
            y(1) = "Lunes"
            y(2) = "Martes"
            y(3) = "Miercoles"
            y(4) = "Jueves"
            y(5) = "Viernes"
            y(6) = "Sabado"

            ' Non-listable persons are counted too, so the progress count may not reach NumPers.
            Dim NumPers As Integer = ListadoPersonas.Count
            ' Starts at zero and is incremented before SetState, so the first listable person
            ' shows as "1 de N". Persons later skipped for FECHABAJA still advance it.
            Dim ContadorPers As Integer
            ' Keeps the caller's start, because FechaInicio is moved per person and restored on
            ' each pass.
            Dim Fechainicioper As Date = FechaInicio

            ' Filled only when Incumplimiento is True and a person ends with a negative Horainct.
            ' It is read only by the spreadsheet branch after the loop, which writes one row per
            ' entry.
            Dim ListaIncumplimiento As New List(Of PerIncumplimiento)

            ' ToList takes a snapshot of the listable persons before the loop starts. Persons with
            ' LISTABLEPARAELHORARIO False get no header, no rows, no totals and no HORASMES
            ' record. Processing follows the order of ListadoPersonas, which matters for the
            ' department grouping further down.
            For Each Persona In ListadoPersonas.Where(Function(x) x.LISTABLEPARAELHORARIO = True).ToList

                ' The counter advances before the FECHABAJA test, so persons skipped by that test
                ' are counted too.
                ContadorPers += 1
                ' Collects the HORASEXTRAS entities built for this person while walking the days,
                ' plus the surplus record added at the end. They are attached to the person only
                ' when ActualizoMes is True; otherwise the list is dropped when the next person
                ' starts.
                Dim ListadoHorasExtra As New List(Of HORASEXTRAS)

                If Background = False Then DXSplashScreen.SetState("Generando Listado de Picadas. " & Persona.APELLIDOSNOMBRE & " (" & ContadorPers.ToString & " de " & NumPers.ToString & ")")

                ' Example: if the previous person joined on day 15 of the range, FechaInicio was
                ' moved to that day. Without this reset the next person would also start on day 15
                ' and lose days 1 to 14 from their listing and totals.
                FechaInicio = Fechainicioper

                ' This block resets the accumulators and adds the headers. A person who left
                ' before the period is skipped. With FECHABAJA Nothing, the first
                ' comparison yields Nothing and the non-short-circuit Or still gives True.
                If Persona.FECHABAJA >= FechaInicio Or Persona.FECHABAJA Is Nothing = True Then
                    ' A person who joined mid-range starts at FECHAALTA. The header, the totals
                    ' and HORASMES all use this later date.
                    If Persona.FECHAALTA > FechaInicio Then FechaInicio = Persona.FECHAALTA

                    ' The previous values are copied before the accumulators are reset. Saldoa is
                    ' therefore built from the totals as they stand on entry to this block, which
                    ' are the values left by the person processed before, or by an earlier call,
                    ' since these are members.
                    Horatrata = Horatrat : Htrata = Htrat : Horabonta = Horabont : Horabonguata = Horabonguat : Horaincta = Horainct
                    Htratata = Htratat : Difta = Dift
                    ' Example: previous totals of 140:00 worked, 5:00 additional and 147:00
                    ' expected give Saldoa -2:00. Datostot recomputes Saldoa from the current
                    ' person's totals after the day loop, so the totals row and HORASMES use that
                    ' later value, not this one.
                    Saldoa = Htrata + Htratata - Horatrata
                    ' A negative balance absorbs Horabonta first. Example: Saldoa -05:00 with
                    ' Horabonta 03:00 becomes Saldoa -02:00 and Horabonta 00:00. With Horabonta
                    ' 08:00 instead, Saldoa becomes 00:00 and Horabonta keeps the 03:00 left over.
                    If Saldoa < HoraCero And Horabonta > HoraCero Then
                        Saldoa += Horabonta
                        Horabonta = MaxHora(HoraCero, Saldoa)
                        Saldoa = MinHora(HoraCero, Saldoa)
                    End If

                    ' The resets must come after the copies above. Doing them first would copy
                    ' zeros into the saved fields, and the opening balance would always be zero.
                    Horatrat = HoraCero : Horatra = HoraCero
                    ' Htratact and Htratacto are copied here and reset a few lines below, in the
                    ' same copy-then-reset order as the other totals.
                    Htratacta = Htratact : Htratactoa = Htratacto

                    Htrat = HoraCero : Htra = HoraCero
                    Horabon = HoraCero : Horabont = HoraCero
                    Horabongua = HoraCero : Horabonguat = HoraCero
                    ' Horascursot has no saved copy, so the previous person's course total is
                    ' simply discarded here.
                    Horascursot = HoraCero

                    ' Dift and Horainasist restart at zero as well. Horainasist is not added to
                    ' anywhere in this method. Datostot, the totals row and HORASMES read whatever
                    ' value it holds when they run.
                    Horainct = HoraCero : Htratat = HoraCero : Htratact = HoraCero : Htratcto = HoraCero : Dift = HoraCero : Horainasist = HoraCero

                    'Cargamos el bloque de cabecera pero una sola vez apra el mes
                    ParametrosBloques = New List(Of ParametroXHTML)
                    ' The LISTHOR header block takes three parameters: $001 is the marker chosen
                    ' below, $002 the period text and $003 the generation time.
                    ParametroUnoaUno = New ParametroXHTML
                    ParametroUnoaUno.Codigo = "$001"

                    ' Primera is a member and is never reset here. Only the first header of the
                    ' instance gets an empty $001.
                    If Primera = False Then
                        Primera = True
                        ParametroUnoaUno.Codigo = "$001"
                        ParametroUnoaUno.Valor = ""

                    Else
                        ParametroUnoaUno.Codigo = "$001"
                        ParametroUnoaUno.Valor = "tablaNoPrimera"

                    End If

                    ParametrosBloques.Add(ParametroUnoaUno)

                    ParametroUnoaUno = New ParametroXHTML
                    ParametroUnoaUno.Codigo = "$002"
                    ' The start day is padded to two digits but the end day is not, so a range
                    ' from day 3 to day 5 prints "03-..." and "5-...". FechaInicio is the possibly
                    ' moved start, so a person who joined mid-range shows their own first day.
                    ParametroUnoaUno.Valor = FechaInicio.Date.Day.ToString.PadLeft(2, "0") & "-" & FechaInicio.MesCastellano() & "-" & FechaInicio.Year.ToString & " al " & FechaFin.Date.Day.ToString & "-" & FechaFin.MesCastellano() & "-" & FechaFin.Year.ToString
                    ParametrosBloques.Add(ParametroUnoaUno)

                    ParametroUnoaUno = New ParametroXHTML
                    ParametroUnoaUno.Codigo = "$003"
                    ' Date.Now is formatted with the current culture, so the format of the
                    ' generation stamp follows the machine's regional settings.
                    ParametroUnoaUno.Valor = Date.Now.ToString
                    ParametrosBloques.Add(ParametroUnoaUno)

                    ' Blocks are appended in call order. This header comes first, then the
                    ' department and name blocks, then the per-day date and row blocks, and last
                    ' the DATOSTOT totals. CrearXHTML receives them in that same order at the end.
                    AñadeBloque(BloquesPlantilla, "LISTHOR", ParametrosBloques, 2)

                    ' Persona.DEPARTAMENTO must be set. For a person without one this line throws
                    ' a NullReferenceException, and the whole call ends through the Catch.
                    Cabedepa(BloquesPlantilla, Persona.DEPARTAMENTO.DESCRIPCION)

                    Cabenomb(BloquesPlantilla, Persona)

                    ' These two fields are overwritten for every processed person, so after the
                    ' loop they hold the dates of the last person processed. Unlike the $002
                    ' header text, the end day is padded here.
                    ListadoDePicadas.FechaInicio = FechaInicio.Date.Day.ToString.PadLeft(2, "0") & "-" & FechaInicio.MesCastellano() & "-" & FechaInicio.Year.ToString
                    ListadoDePicadas.FechaFin = FechaFin.Date.Day.ToString.PadLeft(2, "0") & "-" & FechaFin.MesCastellano() & "-" & FechaFin.Year.ToString

                    ' A new Departamento is created for each person but added to LisDep only when
                    ' its name is new. When the name already exists, this object stays outside
                    ' LisDep, and the person goes into ListaPersonasDepar, which is the list of
                    ' the most recently created department.
                    Me.Departamento = New Departamento
                    ' LisDep is assigned by reference, so departments added to it later in the
                    ' loop still appear in ListadoDePicadas.
                    ListadoDePicadas.ListaDepartamento = LisDep
                    ' Departments are matched by name. ListaPersonasDepar is only replaced when a
                    ' new department appears, so a person is added to the most recently created
                    ' list. ListadoPersonas must arrive grouped by department for each person to
                    ' land under their own department.
                    If LisDep.Any(Function(x) x.NombreDepartamento = Persona.DEPARTAMENTO.DESCRIPCION) = False Then
                        LisDep.Add(Me.Departamento)
                        ListaPersonasDepar = New List(Of PersonaCH)
                    End If
                    Me.Departamento.NombreDepartamento = Persona.DEPARTAMENTO.DESCRIPCION
                    ' PersonaDepar is a member. The code after the day loop uses it to attach this
                    ' person's TotalesPeriodo, so it must not be replaced before then.
                    PersonaDepar = New PersonaCH
                    PersonaDepar.ApellidosNombre = Persona.APELLIDOSNOMBRE
                    ListaPersonasDepar.Add(PersonaDepar)
                    Me.Departamento.LisPersonas = ListaPersonasDepar
                    ' ListaFechaPIAS is a member shared with the day code below. Every FechaTurno
                    ' built for this person is added to it, including those for absences.
                    ListaFechaPIAS = New List(Of FechaTurno)
                    PersonaDepar.LisFechasTurnos = ListaFechaPIAS

                Else
                    ' A skipped person leaves the running totals untouched. If the last person in
                    ' the list is skipped, HorasTraPeriodo at the end reports the previous
                    ' person's expected hours.
                    Continue For
                End If

                Dim DifFechas As System.TimeSpan
                ' FechaInicio may already have moved to the person's FECHAALTA. If that date falls
                ' after FechaFin, DifFechas is negative and no day is processed, although the
                ' header blocks for the person have already been added.
                DifFechas = FechaFin.Subtract(FechaInicio)

                ' Both ends are included: 1 to 31 March gives TotalDays 30 and 31 passes. An end
                ' before the start gives none.
                For f = 0 To DifFechas.TotalDays

                    ' Fech is taken at midnight, so the equality tests below, against
                    ' ASISTENCIAS.FECHA and against the .Date of each picada's HORA, compare whole
                    ' days.
                    Dim Fech = FechaInicio.AddDays(f).Date

                    ' EsFiestaomes is computed once per day. Every EsFiestaomes branch below reads
                    ' it: row skipping, the morning classification, the extra brackets and the
                    ' FACTORVIESABDOM conversion of worked time.
                    Dim EsFiestaomes As Boolean = EsFiestaSabadoDomingo(bd, Fech.Date)

                    ' These are indices into the day's Horam array and are reset every day. Pinima
                    ' and Pfinma bound the morning span, Pinita and Pfinta the afternoon span, and
                    ' zero means not set. Pfinma and Pfinta are also passed to LeeAsistencias.
                    Dim Pinima, Pfinma, Pinita, Pfinta As Integer

                    Pinima = 0 : Pfinma = 0 : Pinita = 0 : Pfinta = 0

                    ' Daily values are reset so nothing from the previous day leaks into this
                    ' day's rows or totals. Horascurso is not reset here; the afternoon loop
                    ' clears it after each row.
                    Htra = HoraCero : Htratar = HoraCero : Htratarc = HoraCero : Htratarco = HoraCero
                    Horabon = HoraCero
                    Horabongua = HoraCero
                    HOR = HoraCero : Hora = HoraCero
                    Horainc = HoraCero : Horainasis = HoraCero

                    Inci = ""

                    ' Schedule choice. A dated HORARIOSPERSONAS row that covers Fech is taken
                    ' before an open-ended row (FECHAFIN Nothing). Without a covering row the
                    ' open-ended row is taken, and without one the day is skipped.
                    Dim ExisteHorario As Boolean = Persona.HORARIOSPERSONAS.Any(Function(x) x.FECHAFIN IsNot Nothing AndAlso x.FECHAFIN >= Fech AndAlso x.FECHAINICIO <= Fech)

                    If ExisteHorario = False Then
                        ExisteHorario = Persona.HORARIOSPERSONAS.Any(Function(x) x.FECHAFIN Is Nothing)
                        If ExisteHorario = True Then
                            Horario = Persona.HORARIOSPERSONAS.Where(Function(x) x.FECHAFIN Is Nothing).First
                        End If
                    Else
                        ExisteHorario = Persona.HORARIOSPERSONAS.Any(Function(x) (x.FECHAFIN Is Nothing OrElse x.FECHAFIN >= Fech) AndAlso x.FECHAINICIO <= Fech)
                        If ExisteHorario = True Then

                            ' The descending order puts the dated rows before the open-ended ones
                            ' (Nothing sorts first in ascending order).
                            Horario = Persona.HORARIOSPERSONAS.Where(Function(x) (x.FECHAFIN Is Nothing OrElse x.FECHAFIN >= Fech) AndAlso x.FECHAINICIO <= Fech).OrderByDescending(Function(x) x.FECHAFIN).First

                        Else
                            ExisteHorario = Persona.HORARIOSPERSONAS.Any(Function(x) x.FECHAFIN Is Nothing AndAlso x.FECHAINICIO >= Fech)
                            If ExisteHorario = True Then
                                Horario = Persona.HORARIOSPERSONAS.Where(Function(x) x.FECHAFIN Is Nothing AndAlso x.FECHAINICIO >= Fech).OrderByDescending(Function(x) x.FECHAFIN).First
                            End If
                        End If

                    End If

                    ' A day with no chosen schedule row adds no row, no total and no entry to
                    ' ListaFechaPIAS, so it does not appear in the listing.
                    If ExisteHorario Then

                        Dim IDHORARIO As Integer?
                        Dim IdTurno As Integer?
                        Dim ElTurno As TURNOSTEMPORALES

                        ' Both ids are nullable and may be replaced by a temporary shift just
                        ' below. They are then passed to CargaHorario and used for the turn
                        ' lookup.
                        IDHORARIO = Horario.IDHORARIO
                        IdTurno = Horario.IDTURNO

                        ' A temporary shift covering Fech overrides the schedule and turn ids.
                        If Horario.TURNOSTEMPORALES.Where(Function(x) x.FECHAFIN >= Fech AndAlso x.FECHAINICIO <= Fech).Count <> 0 Then
                            ' When several temporary shifts cover Fech, First takes whichever one
                            ' the collection yields first, because no order is applied.
                            ElTurno = Horario.TURNOSTEMPORALES.Where(Function(x) x.FECHAFIN >= Fech AndAlso x.FECHAINICIO <= Fech).First

                            IDHORARIO = ElTurno.IDHORARIO
                            IdTurno = ElTurno.IDTURNO

                        End If

                        ' Horarios, the result of CargaHorario, supplies the time bounds used
                        ' below: obligated, possible and habitual starts and ends, hours per turn
                        ' and the TRAMO brackets. Horario, the person's assignment row, supplies
                        ' the flags and factors. The two names differ by one letter and are easy
                        ' to confuse.
                        Dim Horarios = CargaHorario(bd, IDHORARIO, IdTurno, Fech)

                        ' Without an ENUMERACIONES row the turn defaults to morning. The branches
                        ' below test Turno with Contains("TARDE") and Contains("MAÑANA").
                        Turno = "MAÑANA"

                        If bd.ENUMERACIONES.Where(Function(x) x.IDENUMERACION = IdTurno).Count > 0 Then
                            ' Turno holds the enumeration's DESCRIPCION text, and later branches
                            ' only test substrings of it. A description containing "TARDE" makes
                            ' this an afternoon turn for every rule below.
                            Turno = bd.ENUMERACIONES.Where(Function(x) x.IDENUMERACION = IdTurno).First.DESCRIPCION
                        End If

                        Dim Habitualinicimañana, Posiblinicimañana, Obligadoiniciomañana, Obligadofinmañana, Habitualfinmañana, Posiblefinmañana As TimeSpan

                        Habitualinicimañana = Horarios.HABITUALINICIOMAÑANA
                        Posiblinicimañana = Horarios.POSIBLEINICIOMAÑANA
                        Obligadoiniciomañana = Horarios.OBLIGADOINICIOMAÑANA

                        Obligadofinmañana = Horarios.OBLIGADOFINMAÑANA
                        Habitualfinmañana = Horarios.HABITUALFINMAÑANA
                        Posiblefinmañana = Horarios.POSIBLEFINMAÑANA

                        If EsFiestaomes = True Then
                            Habitualinicimañana = HoraCero : Posiblinicimañana = HoraCero
                            Obligadoiniciomañana = HoraCero : Obligadofinmañana = HoraCero
                            Habitualfinmañana = TimeSpan.Parse("23:59:00") : Posiblefinmañana = TimeSpan.Parse("23:59:00")
                        End If

                        ' Totalpicadas ends up equal to ListaPicadas.Count and is used only in the
                        ' row-skip test below.
                        Dim Totalpicadas As Integer = 0

                        Dim ListaPicadas As List(Of PICADAS)
                        ' HORA.Value throws for a picada without HORA, so every picada must have
                        ' one.
                        ListaPicadas = (From x In Persona.PICADAS Where Fech = x.HORA.Value.Date
                                        Order By x.HORA).ToList

                        Totalpicadas += ListaPicadas.Count

                        Inci = ""

                        ' Holidays and weekends without picadas produce no row at all.
                        If EsFiestaomes = False Or Totalpicadas <> 0 Then
                            Inci = ""
                            Htra = HoraCero
                            ' Example: HORASTRABAJOMAÑANA 7:00 on an afternoon turn with
                            ' HORASTRABAJOTARDE 6:00 gives Horatra 6:00. When the afternoon value
                            ' is null, Horatra stays at 7:00.
                            Horatra = Horarios.HORASTRABAJOMAÑANA
                            If Turno.Contains("TARDE") And Horarios.HORASTRABAJOTARDE Is Nothing = False Then Horatra = Horarios.HORASTRABAJOTARDE

                            ' A working day with no picadas takes this branch. Either the day's
                            ' asistencias are read, or an absence row is written. An EsFiestaomes
                            ' day can only get this far if it has picadas, so it goes to the Else.
                            If ListaPicadas.Count = 0 And EsFiestaomes = False Then

                                ' Equality with Fech matches only ASISTENCIAS whose FECHA is that
                                ' exact midnight value.
                                Dim ExistenAsistencias As Boolean = Persona.ASISTENCIAS.Any(Function(x) x.FECHA = Fech)

                                Maota = "DIA"

                                If ExistenAsistencias Then

                                    Dim ListaAsistencias As List(Of bdParlamento.ASISTENCIAS)
                                    ListaAsistencias = Persona.ASISTENCIAS.Where(Function(x) x.FECHA = Fech).ToList

                                    ' LaPrimera is passed as False because the day has no picada
                                    ' rows. Pfinma and Pfinta are still zero from the daily reset.
                                    LeeAsistencias(bd, ListaAsistencias, Me.BloquesPlantilla, Persona, Fech, Horarios, False, Turno, Pfinma, Pfinta)
                                Else

                                    ' The AUSENTE text is what turns the row red in the colour
                                    ' test below. The date is printed as dd/MM/yyyy, with day and
                                    ' month padded.
                                    Inci = "AUSENTE EL: " & Fech.Day.ToString.PadLeft(2, "0") & "/" & Fech.Month.ToString.PadLeft(2, "0") & "/" & Fech.Year.ToString

                                    ' A day with no expected hours is shown as compensated. It is
                                    ' not red, because the colour test looks only for AUSENTE and
                                    ' FALTA PICADAS.
                                    If Horatra = HoraCero Then
                                        Inci = "Compensado por acumulación de jornada el dia: " & Fech.Day.ToString.PadLeft(2, "0") & "/" & Fech.Month.ToString.PadLeft(2, "0") & "/" & Fech.Year.ToString
                                    End If

                                    ' Absence is charged the obligated morning span, unless the
                                    ' schedule has no morning hours.
                                    Horainc = -(Horarios.OBLIGADOFINMAÑANA - Horarios.OBLIGADOINICIOMAÑANA)

                                    'Si es una fecha casada sin turno asignada
                                    If Horarios.HORASTRABAJOMAÑANA = HoraCero Then
                                        Horainc = HoraCero
                                    End If

                                    ' Example: Horatra 7:00 gives Dif -7:00, so the totals gain
                                    ' 7:00 expected and nothing worked. Htratar and the extras are
                                    ' still zero from the daily reset, so their totals do not
                                    ' change.
                                    Htra = HoraCero : Dif = Htra - Horatra
                                    Horatrat += Horatra : Htrat += Htra : Htratat += Htratar : Horabont += Horabongua : Horabonguat += Horabongua
                                    Horainct += Horainc

                                    Dift += Dif

                                    ' Cabefech opens a date block and Datoshor adds the row block
                                    ' under it. The template output follows this call order.
                                    Cabefech(BloquesPlantilla, Fech, Persona.NIF)

                                    Datoshor(BloquesPlantilla, Persona.NIF, Fech)

                                    ' The FechaTurno is added to ListaFechaPIAS before its fields
                                    ' are filled. The list holds the reference, so the later
                                    ' assignments still show.
                                    PerFechaTurno = New FechaTurno
                                    LisPicAsi = New List(Of PicadaAsistencia)
                                    PerFechaTurno.LisPicadasAsistencias = LisPicAsi
                                    ListaFechaPIAS.Add(PerFechaTurno)

                                    ' DesFechaTurno joins the padded dd/MM/yyyy date, a hyphen and
                                    ' the full turn description.
                                    PerFechaTurno.DesFechaTurno = Fech.Day.ToString.PadLeft(2, "0") & "/" & Fech.Month.ToString.PadLeft(2, "0") & "/" & Fech.Year.ToString & "-" & Turno
                                    PicAsi = New PicadaAsistencia
                                    If Inci.Contains("FALTA PICADAS") = True OrElse Inci.Contains("AUSENTE") = True Then
                                        PicAsi.Color = "ROJO"
                                    End If

                                    LisPicAsi.Add(PicAsi)

                                    PicAsi.Fecha = Fech.Day.ToString.PadLeft(2, "0") & "/" & Fech.Month.ToString.PadLeft(2, "0") & "/" & Fech.Year.ToString

                                    ' HOR was reset to zero for the day and no picada set it, so
                                    ' the Hora column of this absence row is blank. HoraReal below
                                    ' is blank for the same reason.
                                    PicAsi.Hora = HOR.Hours.ToString.PadLeft(2, "0") & ":" & HOR.Minutes.ToString.PadLeft(2, "0")

                                    ' Each column follows the same pattern: format it, replace it
                                    ' with a minus-prefixed form when negative, then blank it when
                                    ' zero. The zero test runs last, so a zero value prints as an
                                    ' empty cell.
                                    If HOR < HoraCero Then
                                        PicAsi.Hora = "-" & HOR.Hours.ToString.PadLeft(2, "0") & ":" & HOR.Minutes.ToString.PadLeft(2, "0")
                                    End If

                                    If HOR = HoraCero Then
                                        PicAsi.Hora = ""
                                    End If

                                    PicAsi.HoraReal = Hora.Hours.ToString.PadLeft(2, "0") & ":" & Hora.Minutes.ToString.PadLeft(2, "0")

                                    If Hora < HoraCero Then
                                        PicAsi.HoraReal = "-" & Hora.Hours.ToString.PadLeft(2, "0") & ":" & Hora.Minutes.ToString.PadLeft(2, "0")
                                    End If

                                    If Hora = HoraCero Then
                                        PicAsi.HoraReal = ""
                                    End If

                                    PicAsi.Incidencia = Inci
                                    ' Only Hours and Minutes are printed, so a daily value prints
                                    ' in full only while it stays under 24 hours. Example: Horatra
                                    ' 7:30 prints "07:30".
                                    PicAsi.HorasATrabajar = Horatra.Hours.ToString.PadLeft(2, "0") & ":" & Horatra.Minutes.ToString.PadLeft(2, "0")
                                    If Horatra < HoraCero Then
                                        PicAsi.HorasATrabajar = "-" & Horatra.Hours.ToString.PadLeft(2, "0") & ":" & Horatra.Minutes.ToString.PadLeft(2, "0")
                                    End If
                                    If Horatra = HoraCero Then
                                        PicAsi.HorasATrabajar = ""
                                    End If

                                    PicAsi.HorasTrabajadas = Htra.Hours.ToString.PadLeft(2, "0") & ":" & Htra.Minutes.ToString.PadLeft(2, "0")
                                    If Htra < HoraCero Then
                                        PicAsi.HorasTrabajadas = "-" & Htra.Hours.ToString.PadLeft(2, "0") & ":" & Htra.Minutes.ToString.PadLeft(2, "0")
                                    End If
                                    If Htra = HoraCero Then
                                        PicAsi.HorasTrabajadas = ""
                                    End If

                                    PicAsi.HorasExtraACompensar = Horabon.Hours.ToString.PadLeft(2, "0") & ":" & Horabon.Minutes.ToString.PadLeft(2, "0")
                                    If Horabon < HoraCero Then
                                        PicAsi.HorasExtraACompensar = "-" & Horabon.Hours.ToString.PadLeft(2, "0") & ":" & Horabon.Minutes.ToString.PadLeft(2, "0")
                                    End If
                                    If Horabon = HoraCero Then
                                        PicAsi.HorasExtraACompensar = ""
                                    End If

                                    PicAsi.HorasExtraAguardar = Horabongua.Hours.ToString.PadLeft(2, "0") & ":" & Horabongua.Minutes.ToString.PadLeft(2, "0")
                                    If Horabongua < HoraCero Then
                                        PicAsi.HorasExtraAguardar = "-" & Horabongua.Hours.ToString.PadLeft(2, "0") & ":" & Horabongua.Minutes.ToString.PadLeft(2, "0")
                                    End If
                                    If Horabongua = HoraCero Then
                                        PicAsi.HorasExtraAguardar = ""
                                    End If

                                    ' Example: Dif -7:00 first formats as "-7:00", because Hours
                                    ' is -7. The negative branch then replaces it with "-07:00".
                                    PicAsi.Saldo = Dif.Hours.ToString.PadLeft(2, "0") & ":" & Dif.Minutes.ToString.PadLeft(2, "0")

                                    If Dif < HoraCero Then
                                        ' A negative TimeSpan has negative Hours and Minutes, so
                                        ' Math.Abs keeps a single sign: -05:30 has Hours -5 and
                                        ' Minutes -30.
                                        PicAsi.Saldo = "-" & Math.Abs(Dif.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Dif.Minutes).ToString.PadLeft(2, "0")
                                    End If

                                    If Dif = HoraCero Then
                                        PicAsi.Saldo = ""
                                    End If

                                    PicAsi.HorasRecuperables = Horainasis.Hours.ToString.PadLeft(2, "0") & ":" & Horainasis.Minutes.ToString.PadLeft(2, "0")
                                    If Horainasis < HoraCero Then
                                        PicAsi.HorasRecuperables = "-" & Horainasis.Hours.ToString.PadLeft(2, "0") & ":" & Horainasis.Minutes.ToString.PadLeft(2, "0")
                                    End If
                                    If Horainasis = HoraCero Then
                                        PicAsi.HorasRecuperables = ""
                                    End If

                                    ' Example: Horainc -5:00 prints "-05:00" through the negative
                                    ' branch, which applies Math.Abs to both parts.
                                    PicAsi.HorasIncumplimiento = Horainc.Hours.ToString.PadLeft(2, "0") & ":" & Horainc.Minutes.ToString.PadLeft(2, "0")
                                    If Horainc < HoraCero Then
                                        PicAsi.HorasIncumplimiento = "-" & Math.Abs(Horainc.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Horainc.Minutes).ToString.PadLeft(2, "0")
                                    End If

                                    If Horainc = HoraCero Then
                                        PicAsi.HorasIncumplimiento = ""
                                    End If

                                    PicAsi.HorasTrabajadasTarde = Htratar.Hours.ToString.PadLeft(2, "0") & ":" & Htratar.Minutes.ToString.PadLeft(2, "0")
                                    If Htratar < HoraCero Then
                                        PicAsi.HorasTrabajadasTarde = "-" & Htratar.Hours.ToString.PadLeft(2, "0") & ":" & Htratar.Minutes.ToString.PadLeft(2, "0")
                                    End If
                                    If Htratar = HoraCero Then
                                        PicAsi.HorasTrabajadasTarde = ""
                                    End If

                                End If

                            Else

                                Dim ExistenAsistencias As Boolean = Persona.ASISTENCIAS.Any(Function(x) x.FECHA = Fech)
                                ' ExiTarde is True when one of the day's asistencias has a
                                ' FECHAHASTA later than Fech, so it runs past this day. Such a day
                                ' is not turned into an absence row further down.
                                Dim ExiTarde As Boolean = Persona.ASISTENCIAS.Any(Function(x) x.FECHA = Fech AndAlso x.FECHAHASTA > Fech)

                                Maota = "DIA"

                                ' Htratar is cleared because the afternoon loop adds it to Htratat
                                ' on every row, and only the row that computes it should carry a
                                ' value.
                                Htratar = HoraCero
                                Dim PicaNum As Integer = 0
                                'Cargamos las picadas
                                Dim Incidencias(14) As String
                                ' The arrays have 15 slots, and index 0 is not used because
                                ' PicaNum starts at 1, so up to 14 picadas per day fit. A
                                ' fifteenth picada would index past the end, and the whole call
                                ' would end through the Catch.
                                Dim Horam(14) As TimeSpan
                                Dim Tipo(14) As String
                                Dim Cinc(14) As String
                                Dim MamHorarioNuevo(14) As TimeSpan

                                For Each PicX In ListaPicadas
                                    Dim IncidenciaOBJ As INCIDENCIASCONTROLHORARIO

                                    ' PicaNum is incremented before use so the first picada lands
                                    ' at index 1. The later loops and the Pinima = 1 default rely
                                    ' on this.
                                    PicaNum = PicaNum + 1
                                    ' Seconds are dropped, so 08:59:47 becomes 08:59.
                                    ' MamHorarioNuevo keeps this raw minute time for the Hora
                                    ' column. Horam is adjusted later and feeds HoraReal and every
                                    ' calculation.
                                    Horam(PicaNum) = TimeSpan.Parse(PicX.HORA.Value.Hour.ToString.PadLeft(2, "0") & ":" & PicX.HORA.Value.Minute.ToString.PadLeft(2, "0"))
                                    MamHorarioNuevo(PicaNum) = Horam(PicaNum)
                                    ' Tipo and Cinc stay Nothing for picadas without an incidence,
                                    ' and also when the incidence row is missing. VB's = treats a
                                    ' Nothing string as equal to "", so such picadas match the
                                    ' Tipo(...) = "" tests below.
                                    If PicX.IDINCIDENCIA Is Nothing = False Then
                                        If bd.INCIDENCIASCONTROLHORARIO.Where(Function(x) x.IDINCIDENCIA = PicX.IDINCIDENCIA).Count <> 0 Then
                                            ' Two queries run, one to count and one to fetch, both
                                            ' comparing against the picada's nullable
                                            ' IDINCIDENCIA.
                                            IncidenciaOBJ = bd.INCIDENCIASCONTROLHORARIO.Where(Function(x) x.IDINCIDENCIA = PicX.IDINCIDENCIA).First
                                            ' Incidencias is the text shown in the row, and notes
                                            ' may be appended to it later. Cinc keeps the
                                            ' unchanged description for the rule tests. Tipo is
                                            ' the description of the incidence's enumeration,
                                            ' which the HORA INICIO, HORA FIN and IGNORAR rules
                                            ' use.
                                            Incidencias(PicaNum) = IncidenciaOBJ.DESCRIPCION
                                            Tipo(PicaNum) = IncidenciaOBJ.ENUMERACIONES.DESCRIPCION
                                            Cinc(PicaNum) = IncidenciaOBJ.DESCRIPCION
                                        Else
                                            ' This text contains neither AUSENTE nor FALTA
                                            ' PICADAS, so it does not turn the row red. It is not
                                            ' TELETRABAJO either, so in the morning loop it opens
                                            ' a date group of its own.
                                            Incidencias(PicaNum) = "NO EXISTE INCIDENCIA"
                                        End If
                                    End If
                                Next

                                ' Until adjusted, the morning runs from the first picada to the
                                ' last.
                                Pinima = 1
                                Pfinma = PicaNum
                                ' PultMañana ends as the index of the last picada classified as
                                ' morning. Zero means the day has none; the absence test and the
                                ' start of the afternoon loop rely on that.
                                Dim PultMañana As Integer = 0
                                ' POIniTar records the raw time of the latest morning picada that
                                ' meets the tests below. Zero means none yet.
                                Dim POIniTar As TimeSpan = HoraCero
                                Dim Npicadas As Integer = PicaNum

                                ' This loop only classifies picadas and adjusts Horam and the span
                                ' indices. The morning and afternoon loops that follow write the
                                ' rows and totals from the adjusted values.
                                For PicaNum = 1 To Npicadas

                                    ' A picada counts as morning when any one of these holds, and
                                    ' it is not a "PICADA HORA EXTRA": it falls between 05:00 and
                                    ' 15:30 before POIniTar is set, on a non-afternoon turn; the
                                    ' day has one or two picadas and the first is at or before
                                    ' 15:30; it is the second of more than two picadas; the day is
                                    ' a holiday or weekend; one of the MAÑANA-turn cases applies;
                                    ' or it is the fourth picada and the fifth follows it within 3
                                    ' minutes. The final And applies to the whole group.
                                    ' Horam(PicaNum + 1) is only read when at least two picadas
                                    ' follow, so it stays inside the array.
                                    If ((Horam(PicaNum) >= TimeSpan.Parse("05:00:00") And Horam(PicaNum) <= TimeSpan.Parse("15:30:00") And POIniTar = HoraCero And Turno.Contains("TARDE") = False) Or
                                        ((Npicadas = 2 Or Npicadas = 1) And Horam(1) <= TimeSpan.Parse("15:30:00") And Turno.Contains("TARDE") = False) Or
                                        (Npicadas > 2 And PicaNum = 2) Or EsFiestaomes Or
                                        ((POIniTar = HoraCero And Turno.Contains("MAÑANA") And PicaNum > 1 And Horam(1) <= TimeSpan.Parse("15:30:00")) Or
                                         (Npicadas = 3 And Turno.Contains("MAÑANA")) Or
                                         (Horam(Npicadas) <= TimeSpan.Parse("15:30:00") And Turno.Contains("MAÑANA")) Or
                                         (Npicadas > 4 And (PicaNum = 3 Or PicaNum = 4) And Horam(PicaNum) <= TimeSpan.Parse("15:30:00") And Turno.Contains("MAÑANA"))) OrElse
                                        (PicaNum = 4 AndAlso Npicadas - PicaNum >= 2 AndAlso Horam(PicaNum + 1).Subtract(Horam(PicaNum)).TotalMinutes < 3)) And
                                        Cinc(PicaNum) <> "PICADA HORA EXTRA" Then

                                        ' Once POIniTar is set, the 05:00–15:30 test stops
                                        ' matching later picadas.
                                        If (Horam(PicaNum) >= Horarios.OBLIGADOFINMAÑANA And Horam(PicaNum) < Horarios.POSIBLEINICIOTARDE) Or Npicadas > 4 Then
                                            POIniTar = Horam(PicaNum)
                                        End If

                                        If Horam(PicaNum) < Horarios.POSIBLEINICIOTARDE Or Npicadas > 4 Then
                                            ' This test covers every case of the one above, so
                                            ' after both tests POIniTar holds this picada's time
                                            ' whenever it is before POSIBLEINICIOTARDE or the day
                                            ' has more than four picadas. It is set before the
                                            ' Tipo rules below change Horam.
                                            POIniTar = Horam(PicaNum)
                                        End If

                                        ' A justified start on the first picada takes the habitual
                                        ' start time. Anywhere else it is zeroed.
                                        If Tipo(PicaNum) = "HORA INICIO MAÑANA" Then
                                            If PicaNum = 1 Then
                                                ' Example: a justified start picada at 09:40 with
                                                ' HABITUALINICIOMAÑANA 08:00 becomes 08:00, and the
                                                ' span is measured from 08:00. The late-entry charge
                                                ' in the morning loop also needs an empty Tipo, so
                                                ' this picada is not charged.
                                                Horam(PicaNum) = Horarios.HABITUALINICIOMAÑANA
                                                Pinima = 1
                                            Else
                                                Horam(PicaNum) = HoraCero
                                            End If
                                        End If

                                        If Tipo(PicaNum) = "HORA FIN MAÑANA" And PicaNum = 1 Then
                                            ' The zeroed time is raised to POSIBLEINICIOMAÑANA in
                                            ' the morning loop. With only two picadas, the later
                                            ' Tipo(1) rule charges the whole obligated span.
                                            Horam(PicaNum) = HoraCero
                                            Incidencias(PicaNum) = Incidencias(PicaNum) & " HORA FIN EN 1ª PICADA"
                                        End If

                                        ' A justified end takes the habitual end, or the habitual
                                        ' afternoon end on an afternoon turn, and becomes the
                                        ' morning end.
                                        If Tipo(PicaNum) = "HORA FIN MAÑANA" And PicaNum > 1 Then
                                            ' Example: with HABITUALFINMAÑANA 15:00, a justified
                                            ' exit picada at 13:10 becomes 15:00 and marks the
                                            ' morning end at this index.
                                            Horam(PicaNum) = Horarios.HABITUALFINMAÑANA
                                            If Turno.Contains("TARDE") Then
                                                Horam(PicaNum) = Horarios.HABITUALFINTARDE
                                            End If

                                            Pfinma = PicaNum

                                        End If

                                        If Tipo(PicaNum) = "HORA INICIO MAÑANA" And PicaNum = 2 Then
                                            Horam(PicaNum) = HoraCero
                                            Incidencias(PicaNum) = Incidencias(PicaNum) & " HORA INICIAL EN 2ª PICADA"
                                        End If

                                        ' A plain morning picada that follows a justified
                                        ' end-of-morning picada takes over as the morning end, and
                                        ' the earlier end time is zeroed.
                                        If PicaNum > Pfinma And Tipo(PicaNum) = "" And Pfinma > 0 Then
                                            Horam(Pfinma) = HoraCero
                                            Pfinma = PicaNum
                                        End If

                                        ' Picadas are visited in ascending order, so PultMañana
                                        ' ends at the highest morning index, even when an earlier
                                        ' picada failed the tests.
                                        PultMañana = PicaNum

                                        ' Guard duty, the regional holiday and ignored picadas
                                        ' cancel the day's expected, worked and extra time.
                                        If Cinc(PicaNum) = "GUARDIA" Or Cinc(PicaNum) = "DIA ANDALUCIA" Or Tipo(PicaNum) = "IGNORAR" Then
                                            'Ignoramos la picada
                                            Horatra = HoraCero
                                            Htra = HoraCero
                                            Horasextracom = HoraCero : Horasextragua = HoraCero
                                        End If

                                    Else
                                        If Tipo(PicaNum) = "HORA FIN MAÑANA" And PicaNum > 1 And Turno.Contains("TARDE") Then
                                            ' On an afternoon turn, a justified exit that is not
                                            ' classified as morning takes HABITUALFINTARDE, just
                                            ' as in the morning branch.
                                            Horam(PicaNum) = Horarios.HABITUALFINTARDE
                                        End If

                                        ' This runs at the first afternoon picada and caps Pfinma
                                        ' at the last morning picada. With no morning picadas on a
                                        ' non-afternoon working day that has asistencias, and none
                                        ' reaching past Fech, an absence row is written instead.
                                        If Pfinma > PultMañana Then
                                            ' Pfinma drops to PultMañana here, so this test is
                                            ' False for later picadas and the block below runs at
                                            ' most once per day.
                                            Pfinma = PultMañana

                                            If ExistenAsistencias = True And PultMañana = 0 And Turno.Contains("TARDE") = False And EsFiestaomes = False AndAlso ExiTarde = False Then

                                                'Ausencia
                                                Inci = "AUSENTE EL: " & Fech.Day.ToString.PadLeft(2, "0") & "/" & Fech.Month.ToString.PadLeft(2, "0") & "/" & Fech.Year.ToString
                                                ' Absence charges the whole obligated morning span.
                                                ' Example: obligated 09:00 to 14:00 gives -05:00.
                                                Horainc = -(Horarios.OBLIGADOFINMAÑANA - Horarios.OBLIGADOINICIOMAÑANA)
                                                ' Example: Horatra 7:00 gives Dif -7:00. Unlike the
                                                ' no-picada absence path, this one also adds
                                                ' Htratarc and Htratarco, but both are zero from the
                                                ' daily reset, so the result is the same.
                                                Htra = HoraCero : Dif = Htra - Horatra
                                                Horatrat += Horatra : Htrat += Htra : Htratat += Htratar : Htratact += Htratarc : Htratacto += Htratarco : Horabont += Horabongua : Horabonguat += Horabongua
                                                Horainct += Horainc

                                                Dift += Dif

                                                ' Cabefech opens the date block and Datoshor adds
                                                ' the row. The FechaTurno built between them goes to
                                                ' a separate list, so it does not change the XHTML
                                                ' order.
                                                Cabefech(BloquesPlantilla, Fech, Persona.NIF)

                                                PerFechaTurno = New FechaTurno
                                                LisPicAsi = New List(Of PicadaAsistencia)
                                                PerFechaTurno.LisPicadasAsistencias = LisPicAsi
                                                ListaFechaPIAS.Add(PerFechaTurno)
                                                PerFechaTurno.DesFechaTurno = Fech.Day.ToString.PadLeft(2, "0") & "/" & Fech.Month.ToString.PadLeft(2, "0") & "/" & Fech.Year.ToString & "-" & Turno
                                                Datoshor(BloquesPlantilla, Persona.NIF, Fech)

                                                PicAsi = New PicadaAsistencia
                                                If Inci.Contains("FALTA PICADAS") = True OrElse Inci.Contains("AUSENTE") = True Then
                                                    PicAsi.Color = "ROJO"
                                                End If
                                                LisPicAsi.Add(PicAsi)

                                                PicAsi.Fecha = Fech.Day.ToString.PadLeft(2, "0") & "/" & Fech.Month.ToString.PadLeft(2, "0") & "/" & Fech.Year.ToString

                                                ' This row is written during classification, before
                                                ' the morning loop sets HOR and Hora, so the Hora
                                                ' and HoraReal columns both come out blank.
                                                PicAsi.Hora = HOR.Hours.ToString.PadLeft(2, "0") & ":" & HOR.Minutes.ToString.PadLeft(2, "0")
                                                If HOR < HoraCero Then
                                                    PicAsi.Hora = "-" & HOR.Hours.ToString.PadLeft(2, "0") & ":" & HOR.Minutes.ToString.PadLeft(2, "0")
                                                End If

                                                If HOR = HoraCero Then
                                                    PicAsi.Hora = ""
                                                End If

                                                PicAsi.HoraReal = Hora.Hours.ToString.PadLeft(2, "0") & ":" & Hora.Minutes.ToString.PadLeft(2, "0")
                                                If Hora < HoraCero Then
                                                    PicAsi.HoraReal = "-" & Hora.Hours.ToString.PadLeft(2, "0") & ":" & Hora.Minutes.ToString.PadLeft(2, "0")
                                                End If

                                                If Hora = HoraCero Then
                                                    PicAsi.HoraReal = ""
                                                End If

                                                PicAsi.Incidencia = Inci
                                                PicAsi.HorasATrabajar = Horatra.Hours.ToString.PadLeft(2, "0") & ":" & Horatra.Minutes.ToString.PadLeft(2, "0")

                                                If Horatra < HoraCero Then
                                                    PicAsi.HorasATrabajar = "-" & Horatra.Hours.ToString.PadLeft(2, "0") & ":" & Horatra.Minutes.ToString.PadLeft(2, "0")
                                                End If

                                                If Horatra = HoraCero Then
                                                    PicAsi.HorasATrabajar = ""
                                                End If

                                                PicAsi.HorasTrabajadas = Htra.Hours.ToString.PadLeft(2, "0") & ":" & Htra.Minutes.ToString.PadLeft(2, "0")

                                                If Htra < HoraCero Then
                                                    PicAsi.HorasTrabajadas = "-" & Htra.Hours.ToString.PadLeft(2, "0") & ":" & Htra.Minutes.ToString.PadLeft(2, "0")
                                                End If

                                                If Htra = HoraCero Then
                                                    PicAsi.HorasTrabajadas = ""
                                                End If

                                                PicAsi.HorasExtraACompensar = Horabon.Hours.ToString.PadLeft(2, "0") & ":" & Horabon.Minutes.ToString.PadLeft(2, "0")

                                                If Horabon < HoraCero Then
                                                    PicAsi.HorasExtraACompensar = "-" & Horabon.Hours.ToString.PadLeft(2, "0") & ":" & Horabon.Minutes.ToString.PadLeft(2, "0")
                                                End If

                                                If Horabon = HoraCero Then
                                                    PicAsi.HorasExtraACompensar = ""
                                                End If

                                                PicAsi.HorasExtraAguardar = Horabongua.Hours.ToString.PadLeft(2, "0") & ":" & Horabongua.Minutes.ToString.PadLeft(2, "0")

                                                If Horabongua < HoraCero Then
                                                    PicAsi.HorasExtraAguardar = "-" & Horabongua.Hours.ToString.PadLeft(2, "0") & ":" & Horabongua.Minutes.ToString.PadLeft(2, "0")
                                                End If

                                                If Horabongua = HoraCero Then
                                                    PicAsi.HorasExtraAguardar = ""
                                                End If

                                                PicAsi.Saldo = Dif.Hours.ToString.PadLeft(2, "0") & ":" & Dif.Minutes.ToString.PadLeft(2, "0")

                                                If Dif < HoraCero Then
                                                    PicAsi.Saldo = "-" & Math.Abs(Dif.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Dif.Minutes).ToString.PadLeft(2, "0")
                                                End If

                                                If Dif = HoraCero Then
                                                    PicAsi.Saldo = ""
                                                End If

                                                PicAsi.HorasRecuperables = Horainasis.Hours.ToString.PadLeft(2, "0") & ":" & Horainasis.Minutes.ToString.PadLeft(2, "0")
                                                If Horainasis < HoraCero Then
                                                    PicAsi.HorasRecuperables = "-" & Horainasis.Hours.ToString.PadLeft(2, "0") & ":" & Horainasis.Minutes.ToString.PadLeft(2, "0")
                                                End If
                                                If Horainasis = HoraCero Then
                                                    PicAsi.HorasRecuperables = ""
                                                End If

                                                PicAsi.HorasIncumplimiento = Horainc.Hours.ToString.PadLeft(2, "0") & ":" & Horainc.Minutes.ToString.PadLeft(2, "0")

                                                If Horainc < HoraCero Then
                                                    PicAsi.HorasIncumplimiento = "-" & Math.Abs(Horainc.Hours).ToString.PadLeft(2, "0") & ":" & Horainc.Minutes.ToString.PadLeft(2, "0")
                                                End If

                                                If Horainc = HoraCero Then
                                                    PicAsi.HorasIncumplimiento = ""
                                                End If

                                                PicAsi.HorasTrabajadasTarde = Htratar.Hours.ToString.PadLeft(2, "0") & ":" & Htratar.Minutes.ToString.PadLeft(2, "0")

                                                If Htratar < HoraCero Then
                                                    PicAsi.HorasTrabajadasTarde = "-" & Htratar.Hours.ToString.PadLeft(2, "0") & ":" & Htratar.Minutes.ToString.PadLeft(2, "0")
                                                End If

                                                If Htratar = HoraCero Then
                                                    PicAsi.HorasTrabajadasTarde = ""
                                                End If
                                            End If
                                        End If

                                        ' On an afternoon turn the afternoon starts at the first
                                        ' picada.
                                        Pinita = PultMañana + 1
                                        If Turno.Contains("TARDE") Then Pinita = Pinima

                                        ' The first afternoon picada is clamped up to
                                        ' POSIBLEINICIOTARDE, so 15:40 becomes 16:00 when that is
                                        ' the possible start. An extra-hour picada under the usher
                                        ' factor is left unchanged. And binds tighter than Or
                                        ' inside the parentheses.
                                        If PicaNum = Pinita And Horam(PicaNum) < Horarios.POSIBLEINICIOTARDE And (Horario.APLICAFACTORUJIER = False Or Horario.APLICAFACTORUJIER = True And Cinc(PicaNum) <> "PICADA HORA EXTRA") Then
                                            Horam(PicaNum) = Horarios.POSIBLEINICIOTARDE
                                        End If

                                        ' These are cleared on every non-morning picada, so only
                                        ' the values computed for the last picada remain when this
                                        ' loop ends.
                                        Horafintar = HoraCero
                                        Horasextracom = HoraCero
                                        Horasextragua = HoraCero
                                        Horasext = HoraCero

                                        Dim HIniExtra1, HFinExtra1 As TimeSpan
                                        Dim FactorExtra1 As Double
                                        Dim HIniExtra2, HFinExtra2 As TimeSpan
                                        Dim FactorExtra2 As Double

                                        ' A null setting leaves its local at zero. The bracket
                                        ' tests below require positive values, so a missing
                                        ' setting disables its bracket.
                                        If Horario.HORAINICIOEXTRA1.HasValue Then HIniExtra1 = Horario.HORAINICIOEXTRA1.Value
                                        If Horario.HORAFINEXTRA1.HasValue Then HFinExtra1 = Horario.HORAFINEXTRA1.Value
                                        If Horario.FACTOREXTRA1.HasValue Then FactorExtra1 = CDbl(Horario.FACTOREXTRA1.Value)
                                        If Horario.HORAINICIOEXTRA2.HasValue Then HIniExtra2 = Horario.HORAINICIOEXTRA2.Value
                                        If Horario.HORAFINEXTRA2.HasValue Then HFinExtra2 = Horario.HORAFINEXTRA2.Value
                                        If Horario.FACTOREXTRA2.HasValue Then FactorExtra2 = CDbl(Horario.FACTOREXTRA2.Value)

                                        If PicaNum = Npicadas Then
                                            ' A last picada after POSIBLEFINTARDE keeps its real
                                            ' time in Horafintar and Hfinaltar for the extra-time
                                            ' calculation. It is clamped to POSIBLEFINTARDE on
                                            ' ordinary days only.
                                            If Horam(PicaNum) > Horarios.POSIBLEFINTARDE And Horarios.POSIBLEFINTARDE > HoraCero And Cinc(PicaNum) <> "PICADA HORA EXTRA" And Tipo(PicaNum) <> "IGNORAR" Then
                                                ' Example: a last exit at 21:10 with POSIBLEFINTARDE
                                                ' 20:00 keeps 21:10 in Horafintar. On an ordinary
                                                ' day Horam is clamped to 20:00, so worked time
                                                ' stops at the possible end.
                                                Hfinaltar = Horam(PicaNum)
                                                Horafintar = Horam(PicaNum)
                                                If EsFiestaomes = False Then
                                                    Horam(PicaNum) = Horarios.POSIBLEFINTARDE
                                                End If

                                                ' The fallback to schedule brackets only happens
                                                ' when HORAINICIOEXTRA1 holds an explicit zero. If
                                                ' it is Nothing, the comparison yields Nothing and
                                                ' the If is not taken.
                                                If Horario.HORAINICIOEXTRA1 = HoraCero And Horarios.TRAMO1INICIO > HoraCero Then
                                                    HIniExtra1 = Horarios.TRAMO1INICIO.Value
                                                    HFinExtra1 = Horarios.TRAMO1FIN.Value
                                                    FactorExtra1 = CDbl(Horarios.TRAMO1FACTOR.Value)
                                                End If

                                                If Horario.HORAINICIOEXTRA2 = HoraCero And Horarios.TRAMO2INICIO > HoraCero Then
                                                    HIniExtra2 = Horarios.TRAMO2INICIO.Value
                                                    HFinExtra2 = Horarios.TRAMO2FIN.Value
                                                    FactorExtra2 = CDbl(Horarios.TRAMO2FACTOR.Value)
                                                End If

                                                If HIniExtra1 > HoraCero And HFinExtra1 > HoraCero And FactorExtra1 > 0 And Horario.APLICAFACTPERSONHAB Then
                                                    ' Extra time runs from Horario.HORAINICIOEXTRA1 to
                                                    ' whichever comes first, the bracket end or the
                                                    ' actual exit, and never goes below zero. Example:
                                                    ' start 18:00, bracket end 20:00, exit 19:15, factor
                                                    ' 1.5 gives 1:15 × 1.5 = 1:52:30.
                                                    Horasext = MaxHora(HoraCero, (MinHora(HFinExtra1, Horafintar) - Horario.HORAINICIOEXTRA1).Value)
                                                    If Horario.HORAEXTRACOMPENSAMES Then
                                                        ' HORAEXTRACOMPENSAMES decides where the weighted
                                                        ' time goes: True sends it to Horasextracom, shown
                                                        ' as extras to compensate, and False to
                                                        ' Horasextragua, shown as extras to keep.
                                                        Horasextracom = TimeSpan.FromMilliseconds(Horasext.TotalMilliseconds * FactorExtra1)
                                                    Else
                                                        Horasextragua = TimeSpan.FromMilliseconds(Horasext.TotalMilliseconds * FactorExtra1)
                                                    End If
                                                End If

                                                ' Bracket 2 also requires the real exit to be later
                                                ' than its start. Its result is added to bracket 1's
                                                ' result with +=.
                                                If HIniExtra2 > HoraCero And HFinExtra2 > HoraCero And FactorExtra2 > 0 And Horafintar > HIniExtra2 And Horario.APLICAFACTPERSONHAB Then
                                                    Horasext = MaxHora(HoraCero, (MinHora(HFinExtra2, Horafintar) - Horario.HORAINICIOEXTRA2).Value)
                                                    If Horario.HORAEXTRACOMPENSAMES Then
                                                        Horasextracom += TimeSpan.FromMilliseconds(Horasext.TotalMilliseconds * FactorExtra2)
                                                    Else
                                                        Horasextragua += TimeSpan.FromMilliseconds(Horasext.TotalMilliseconds * FactorExtra2)
                                                    End If
                                                End If

                                                ' On an EsFiestaomes day, the unweighted extra span
                                                ' becomes the day's worked time.
                                                If EsFiestaomes Then Htra = Horasext

                                                If Cinc(PicaNum) = "GUARDIA" Or Cinc(PicaNum) = "DIA ANDALUCIA" Or Tipo(PicaNum) = "IGNORAR" Then
                                                    If PicaNum > 2 Then
                                                        ' With more than two picadas, worked time runs from
                                                        ' the afternoon start to the picada two before this
                                                        ' last one.
                                                        Htra = Horam(PicaNum - 2) - Horam(Pinita)
                                                    Else
                                                        Horatra = HoraCero : Htra = HoraCero
                                                        Horasextracom = HoraCero : Horasextragua = HoraCero
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                                ' With asistencias and afternoon picadas, a day that had morning
                                ' picadas is not charged expected hours again.
                                If ExistenAsistencias And Pinima <> Pinita Then
                                    If PultMañana > 0 Then Horatra = HoraCero

                                    Dif = Htra - Horatra

                                    ' These totals are added before the row loops run. The daily
                                    ' values are then cleared, so the morning and afternoon loops
                                    ' start from zero.
                                    Horatrat += Horatra : Htrat += Htra : Htratat += Htratar : Htratact += Htratarc : Htratacto += Htratarco : Horabont += Horabongua : Horabonguat += Horabongua
                                    Dift += Dif

                                    Htra = HoraCero : Htratar = HoraCero : Htratarc = HoraCero : Htratarco = HoraCero : Horabon = HoraCero : Horabongua = HoraCero
                                End If

                                ' The last picada of the day is taken as the end of the afternoon.
                                Pfinta = Npicadas

                                If Turno.Contains("TARDE") = False Then
                                    ' When there are no morning picadas, PultMañana is 0 and this
                                    ' loop runs zero times.
                                    For PicaNum = 1 To PultMañana

                                        ' The Ñ is written as an HTML entity because the label
                                        ' goes into XHTML; y supplies the day name.
                                        Maota = "MA&Ntilde;ANA " & y(Fech.DayOfWeek)
                                        Hora = Horam(PicaNum)
                                        ' Hora carries the adjusted time, used in the calculations
                                        ' and the HoraReal column. HOR carries the raw minute
                                        ' time, used in the Hora column.
                                        HOR = MamHorarioNuevo(PicaNum)

                                        Inci = Incidencias(PicaNum)

                                        ' Each morning row starts with zero work, balance,
                                        ' shortfall and extras. Htraa and Htraprimera hold the
                                        ' start and end used for the span.
                                        Htra = HoraCero : Dif = HoraCero : Horainc = HoraCero : Horabon = HoraCero : Horabongua = HoraCero
                                        Dim Htraa As TimeSpan = HoraCero
                                        Dim Htraprimera As TimeSpan = HoraCero

                                        ' Horatra is cleared on every row so the expected hours
                                        ' land on one row only.
                                        Horatra = HoraCero
                                        ' Expected hours and the negative balance go only on the
                                        ' last morning picada, so the daily figures are added to
                                        ' the totals once, whatever the number of picadas.
                                        If PicaNum = PultMañana Then
                                            Horatra = Horarios.HORASTRABAJOMAÑANA
                                            Dif = -Horatra
                                        End If

                                        ' Late entry: Horainc = OBLIGADOINICIOMAÑANA - Hora, so
                                        ' arriving at 09:20 against 09:00 gives -00:20. Justified
                                        ' picadas, ECS2 and schedules with a zero obligated start
                                        ' are not charged.
                                        If PicaNum = Pinima And Pinima <> Pfinma Then
                                            If Hora > Horarios.OBLIGADOINICIOMAÑANA And Tipo(PicaNum) = "" And Cinc(PicaNum) <> "ECS2" And Horarios.OBLIGADOINICIOMAÑANA > HoraCero Then
                                                Horainc = Horarios.OBLIGADOINICIOMAÑANA - Hora
                                            End If
                                        End If

                                        ' Time before POSIBLEINICIOMAÑANA is not counted: an entry
                                        ' at 07:05 against 07:30 is treated as 07:30.
                                        If Hora < Horarios.POSIBLEINICIOMAÑANA Then
                                            Horabon = HoraCero
                                            Hora = Horarios.POSIBLEINICIOMAÑANA
                                            ' The write-back matters because the span below reads
                                            ' Horam(Pinima), so the clamped start is used rather
                                            ' than the raw one.
                                            Horam(PicaNum) = Hora
                                        End If

                                        ' Htra was reset to zero at the top of this row, so these
                                        ' products are zero here. The visible effect on an
                                        ' EsFiestaomes day is that Dif, Horainc and Horatra are
                                        ' cleared before the end-of-morning branch computes the
                                        ' real span.
                                        If Horario.FACTORVIESABDOM > 0 And EsFiestaomes = True Then

                                            If Horario.HORAEXTRACOMPENSAMES = True Then
                                                Horabon = TimeSpan.FromMilliseconds(Htra.TotalMilliseconds * Horario.FACTORVIESABDOM)
                                                Horasextracom = Horabon
                                            Else
                                                Horabongua = TimeSpan.FromMilliseconds(Htra.TotalMilliseconds * Horario.FACTORVIESABDOM)
                                                Horasextragua = Horabon
                                            End If

                                            Htra = HoraCero : Dif = HoraCero : Horainc = HoraCero : Horatra = HoraCero

                                        End If

                                        ' Worked day: entry 08:10 and exit 15:20, with
                                        ' POSIBLEFINMAÑANA 15:00 and Horatra 07:00. The exit
                                        ' clamps to 15:00, Htra is 06:50 and Dif is -00:10. An
                                        ' exit before OBLIGADOFINMAÑANA adds a negative Horainc
                                        ' for the missing time.
                                        If PicaNum = Pfinma And Pinima <> Pfinma Then

                                            If Hora > Horarios.POSIBLEFINMAÑANA Then

                                                Hora = Horarios.POSIBLEFINMAÑANA
                                                ' The clamped exit is written back, so HoraReal and
                                                ' any later read of Horam show POSIBLEFINMAÑANA.
                                                Horam(PicaNum) = Hora
                                            End If

                                            If Hora < Horarios.OBLIGADOFINMAÑANA And Tipo(PicaNum) = "" Then
                                                ' Example: an exit at 13:30 against
                                                ' OBLIGADOFINMAÑANA 14:00 gives Horainc -00:30.
                                                ' Justified picadas, whose Tipo is not empty, are
                                                ' not charged.
                                                Horainc = Hora - Horarios.OBLIGADOFINMAÑANA
                                            End If

                                            ' This uses the start already clamped to
                                            ' POSIBLEINICIOMAÑANA, not the raw entry.
                                            Htraa = Horam(Pinima)
                                            Htraprimera = Horam(PicaNum)

                                            ' Worked time is the end minus the start, after both
                                            ' clamps. Example: 08:00 to 15:00 gives 7:00. When
                                            ' this is also the last morning row, Horatra is 7:00,
                                            ' Dif is zero and the balance cell prints blank.
                                            Htra = Htraprimera - Htraa
                                            Dif = Htra - Horatra

                                            If Horario.FACTORVIESABDOM > 0 And EsFiestaomes = True Then

                                                If Horario.HORAEXTRACOMPENSAMES = True Then
                                                    ' Example: 4:00 worked on an EsFiestaomes day with
                                                    ' FACTORVIESABDOM 1.5 gives 6:00 of extras. The work
                                                    ' itself is then zeroed, so the day shows only as
                                                    ' extras.
                                                    Horabon = TimeSpan.FromMilliseconds(Htra.TotalMilliseconds * Horario.FACTORVIESABDOM)
                                                    Horasextracom = Horabon
                                                Else
                                                    Horabongua = TimeSpan.FromMilliseconds(Htra.TotalMilliseconds * Horario.FACTORVIESABDOM)
                                                    Horasextragua = Horabon
                                                End If

                                                Htra = HoraCero : Dif = HoraCero : Horainc = HoraCero : Horatra = HoraCero

                                                If Cinc(PicaNum) = "GUARDIA" Or Cinc(PicaNum) = "DIA ANDALUCIA" Or Tipo(PicaNum) = "IGNORAR" Then
                                                    Horatra = HoraCero : Htra = HoraCero
                                                    Horasextracom = HoraCero : Horabon = HoraCero : Horabongua = HoraCero : Horasextragua = HoraCero
                                                End If
                                            End If
                                        End If

                                        If Pfinma = 1 And Turno.Contains("TARDE") Then
                                            Inci = "FALTA PICADA DE LA MAÑANA"
                                            Horainc = HoraCero
                                            Htraprimera = HoraCero
                                            Htra = HoraCero : Dif = Htra - Horatra
                                        End If

                                        ' When the first picada is typed as end of morning and
                                        ' there are only two, the whole obligated span is charged
                                        ' as Horainc.
                                        If Tipo(1) = "HORA FIN MAÑANA" And Npicadas = 2 And PicaNum = 2 Then
                                            Horainc = -(Horarios.OBLIGADOFINMAÑANA - Horarios.OBLIGADOINICIOMAÑANA)
                                            Dif = Htra - Horatra
                                        End If

                                        ' Totals grow row by row. Only the last morning row
                                        ' carries Horatra and the span, so the day's values are
                                        ' added once.
                                        Horatrat += Horatra : Htrat += Htra : Horabont += Horabon : Horabonguat += Horabongua
                                        Horainct += Horainc
                                        Dift += Dif

                                        ' A new date group starts at the first morning picada, and
                                        ' again at any picada whose incidence is not teletrabajo,
                                        ' so incidences appear in their own group.
                                        If PicaNum = Pinima Or (Inci <> "" AndAlso Inci IsNot Nothing AndAlso Inci.Contains("TELETRABAJO") = False) Then

                                            ' Cabefech opens a date block in the XHTML. At the
                                            ' same time a matching FechaTurno with a fresh
                                            ' LisPicAsi starts in the object listing, so both
                                            ' outputs group rows the same way.
                                            Cabefech(BloquesPlantilla, Fech, Persona.NIF)

                                            PerFechaTurno = New FechaTurno
                                            ListaFechaPIAS.Add(PerFechaTurno)
                                            PerFechaTurno.DesFechaTurno = Fech.Day.ToString.PadLeft(2, "0") & "/" & Fech.Month.ToString.PadLeft(2, "0") & "/" & Fech.Year.ToString & "-" & Turno

                                            LisPicAsi = New List(Of PicadaAsistencia)
                                            PerFechaTurno.LisPicadasAsistencias = LisPicAsi

                                        End If

                                        ' Datoshor writes one row block per morning picada, under
                                        ' the latest date block.
                                        Datoshor(BloquesPlantilla, Persona.NIF, Fech)

                                        PicAsi = New PicadaAsistencia
                                        ' A lone picada is always flagged, which makes the row
                                        ' red.
                                        If Npicadas = 1 Then
                                            Inci = "FALTA PICADAS"
                                        End If

                                        ' Example: a lone picada handled in this loop gets Inci
                                        ' "FALTA PICADAS" and the ROJO colour, whatever incidence
                                        ' it had.
                                        If Inci.Contains("FALTA PICADAS") = True OrElse Inci.Contains("AUSENTE") = True Then
                                            PicAsi.Color = "ROJO"
                                        End If

                                        LisPicAsi.Add(PicAsi)

                                        PicAsi.Fecha = Fech.Day.ToString.PadLeft(2, "0") & "/" & Fech.Month.ToString.PadLeft(2, "0") & "/" & Fech.Year.ToString

                                        ' The Hora column shows the raw minute time and HoraReal
                                        ' the adjusted one. A start clamped from 07:05 to 07:30
                                        ' therefore shows 07:05 in Hora and 07:30 in HoraReal.
                                        PicAsi.Hora = HOR.Hours.ToString.PadLeft(2, "0") & ":" & HOR.Minutes.ToString.PadLeft(2, "0")

                                        If HOR < HoraCero Then
                                            PicAsi.Hora = "-" & HOR.Hours.ToString.PadLeft(2, "0") & ":" & HOR.Minutes.ToString.PadLeft(2, "0")
                                        End If

                                        If HOR = HoraCero Then
                                            PicAsi.Hora = ""
                                        End If

                                        PicAsi.HoraReal = Hora.Hours.ToString.PadLeft(2, "0") & ":" & Hora.Minutes.ToString.PadLeft(2, "0")

                                        If Hora < HoraCero Then
                                            PicAsi.HoraReal = "-" & Hora.Hours.ToString.PadLeft(2, "0") & ":" & Hora.Minutes.ToString.PadLeft(2, "0")
                                        End If

                                        If Hora = HoraCero Then
                                            PicAsi.HoraReal = ""
                                        End If

                                        PicAsi.Incidencia = Inci
                                        PicAsi.HorasATrabajar = Horatra.Hours.ToString.PadLeft(2, "0") & ":" & Horatra.Minutes.ToString.PadLeft(2, "0")

                                        If Horatra < HoraCero Then
                                            PicAsi.HorasATrabajar = "-" & Horatra.Hours.ToString.PadLeft(2, "0") & ":" & Horatra.Minutes.ToString.PadLeft(2, "0")
                                        End If

                                        If Horatra = HoraCero Then
                                            PicAsi.HorasATrabajar = ""
                                        End If

                                        PicAsi.HorasTrabajadas = Htra.Hours.ToString.PadLeft(2, "0") & ":" & Htra.Minutes.ToString.PadLeft(2, "0")

                                        If Htra < HoraCero Then
                                            PicAsi.HorasTrabajadas = "-" & Htra.Hours.ToString.PadLeft(2, "0") & ":" & Htra.Minutes.ToString.PadLeft(2, "0")
                                        End If

                                        If Htra = HoraCero Then
                                            PicAsi.HorasTrabajadas = ""
                                        End If

                                        PicAsi.HorasExtraACompensar = Horabon.Hours.ToString.PadLeft(2, "0") & ":" & Horabon.Minutes.ToString.PadLeft(2, "0")

                                        If Horabon < HoraCero Then
                                            PicAsi.HorasExtraACompensar = "-" & Horabon.Hours.ToString.PadLeft(2, "0") & ":" & Horabon.Minutes.ToString.PadLeft(2, "0")
                                        End If

                                        If Horabon = HoraCero Then
                                            PicAsi.HorasExtraACompensar = ""
                                        End If

                                        PicAsi.HorasExtraAguardar = Horabongua.Hours.ToString.PadLeft(2, "0") & ":" & Horabongua.Minutes.ToString.PadLeft(2, "0")

                                        If Horabongua < HoraCero Then
                                            PicAsi.HorasExtraAguardar = "-" & Horabongua.Hours.ToString.PadLeft(2, "0") & ":" & Horabongua.Minutes.ToString.PadLeft(2, "0")
                                        End If

                                        If Horabongua = HoraCero Then
                                            PicAsi.HorasExtraAguardar = ""
                                        End If

                                        PicAsi.Saldo = Dif.Hours.ToString.PadLeft(2, "0") & ":" & Dif.Minutes.ToString.PadLeft(2, "0")
                                        If Dif < HoraCero Then
                                            PicAsi.Saldo = "-" & Math.Abs(Dif.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Dif.Minutes).ToString.PadLeft(2, "0")
                                        End If

                                        If Dif = HoraCero Then
                                            PicAsi.Saldo = ""
                                        End If

                                        PicAsi.HorasRecuperables = Horainasis.Hours.ToString.PadLeft(2, "0") & ":" & Horainasis.Minutes.ToString.PadLeft(2, "0")

                                        If Horainasis < HoraCero Then
                                            PicAsi.HorasRecuperables = "-" & Horainasis.Hours.ToString.PadLeft(2, "0") & ":" & Math.Abs(Horainasis.Minutes).ToString.PadLeft(2, "0")
                                        End If

                                        If Horainasis = HoraCero Then
                                            PicAsi.HorasRecuperables = ""
                                        End If

                                        PicAsi.HorasIncumplimiento = Horainc.Hours.ToString.PadLeft(2, "0") & ":" & Horainc.Minutes.ToString.PadLeft(2, "0")
                                        If Horainc < HoraCero Then
                                            PicAsi.HorasIncumplimiento = "-" & Math.Abs(Horainc.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Horainc.Minutes).ToString.PadLeft(2, "0")
                                        End If

                                        If Horainc = HoraCero Then
                                            PicAsi.HorasIncumplimiento = ""
                                        End If

                                        PicAsi.HorasTrabajadasTarde = Htratar.Hours.ToString.PadLeft(2, "0") & ":" & Htratar.Minutes.ToString.PadLeft(2, "0")
                                        If Htratar < HoraCero Then
                                            PicAsi.HorasTrabajadasTarde = "-" & Htratar.Hours.ToString.PadLeft(2, "0") & ":" & Math.Abs(Htratar.Minutes).ToString.PadLeft(2, "0")
                                        End If
                                        If Htratar = HoraCero Then
                                            PicAsi.HorasTrabajadasTarde = ""
                                        End If

                                    Next

                                End If

                                '###### POR LA TARDE ######

                                If Turno.Contains("TARDE") Then PultMañana = 0

                                Dim POINICIOCurso As Integer = 0
                                Dim POFINCurso As Integer = 0

                                ' On an afternoon turn the loop starts at 1; otherwise it starts
                                ' at the picada after the last morning one. If every picada was
                                ' morning, it runs zero times.
                                For PicaNum = PultMañana + 1 To Npicadas
                                    ' The first PICADA CURSO opens the course and the next one
                                    ' closes it. Afternoon work then restarts at the picada after
                                    ' the course.
                                    If Cinc(PicaNum) = "PICADA CURSO" Then
                                        If POINICIOCurso = 0 Then
                                            ' POINICIOCurso and POFINCurso hold the indices of the
                                            ' course's opening and closing picadas. A third PICADA
                                            ' CURSO moves the closing index again.
                                            POINICIOCurso = PicaNum
                                        Else
                                            POFINCurso = PicaNum
                                            If PicaNum < Npicadas Then Pinita = PicaNum + 1
                                        End If
                                    End If

                                    ' Usher factor with two leading extra-hour picadas. The span
                                    ' must be at least 900000 ms, which is 15 minutes. The start
                                    ' rounds up to the next hour past minute 44, otherwise down.
                                    ' The end rounds up from minute 15, otherwise down. The result
                                    ' is doubled. Example: 15:50 to 18:20 becomes 16:00 to 19:00,
                                    ' so 3:00 × 2 = 6:00 to keep.
                                    If PicaNum = 2 And Npicadas > 2 And Cinc(PicaNum) = "PICADA HORA EXTRA" And Cinc(PicaNum - 1) = "PICADA HORA EXTRA" And Horario.APLICAFACTORUJIER Then
                                        If Horam(PicaNum).TotalMilliseconds - Horam(PicaNum - 1).TotalMilliseconds >= 900000 Then
                                            Dim HoraInicio, Horafin As TimeSpan
                                            HoraInicio = Horam(PicaNum - 1) : Horafin = Horam(PicaNum)

                                            If HoraInicio.Minutes > 44 Then
                                                ' The boundary sits at minute 45: a start at 15:44
                                                ' becomes 15:00, while 15:45 becomes 16:00.
                                                HoraInicio = TimeSpan.FromHours(Horam(PicaNum - 1).Hours + 1)
                                            Else
                                                HoraInicio = TimeSpan.FromHours(Horam(PicaNum - 1).Hours)
                                            End If

                                            If Horafin.Minutes >= 15 Then
                                                ' The boundary sits at minute 15: an end at 18:14
                                                ' becomes 18:00, while 18:15 becomes 19:00.
                                                Horafin = TimeSpan.FromHours(Horam(PicaNum).Hours + 1)
                                            Else
                                                Horafin = TimeSpan.FromHours(Horam(PicaNum).Hours)
                                            End If

                                            Dim Hextras As Double
                                            Hextras = (Horafin.TotalMilliseconds - HoraInicio.TotalMilliseconds) * 2

                                            ' The rounded, doubled span replaces any value to keep
                                            ' and clears the value to compensate, so all these
                                            ' extras are extras to keep.
                                            Horasextragua = TimeSpan.FromMilliseconds(Hextras)

                                            Horasextracom = HoraCero

                                            If Hextras <> 0 Then

                                                Dim newHorasExtras As New bdParlamento.HORASEXTRAS

                                                ' Both dates are set to the day itself; the exact
                                                ' time span is recorded only in DESCRIPCION. The
                                                ' record is attached to the person only when
                                                ' ActualizoMes is True.
                                                newHorasExtras.FECHAHORAINICIO = Fech
                                                newHorasExtras.FECHAHORAFIN = Fech
                                                newHorasExtras.HORASASUMAR = TimeSpan.FromMilliseconds(Hextras)
                                                newHorasExtras.FACTOR = 2
                                                newHorasExtras.DESCRIPCION = "SERVICIOS EXTRAORDINARIOS de " & HoraInicio.ToString & " a " & Horafin.ToString
                                                ListadoHorasExtra.Add(newHorasExtras)

                                            End If

                                        End If

                                        ' The afternoon work span then starts at the third picada,
                                        ' leaving out the extra pair.
                                        Pinita = 3
                                        ' Htratar is cleared so the extra pair is not also counted
                                        ' as afternoon work before the last picada recomputes it.
                                        Htratar = HoraCero

                                    End If

                                    Maota = "TARDE " & y(Fech.DayOfWeek)
                                    ' Each afternoon row starts from the picada's adjusted and raw
                                    ' times, with no work, balance or extras until the rules below
                                    ' set them.
                                    Hora = Horam(PicaNum)
                                    Inci = Incidencias(PicaNum)
                                    Htra = HoraCero
                                    HOR = MamHorarioNuevo(PicaNum)
                                    Dif = HoraCero

                                    Horainc = HoraCero : Horabon = HoraCero : Horabongua = HoraCero

                                    ' The leading extra pair shows its extras on this row, then
                                    ' the values are cleared.
                                    If PicaNum = 2 And Cinc(PicaNum) = "PICADA HORA EXTRA" And Cinc(PicaNum - 1) = "PICADA HORA EXTRA" Then
                                        Horabon = Horasextracom
                                        Horabongua = Horasextragua
                                        Horasextracom = HoraCero
                                        Horasextragua = HoraCero
                                    End If

                                    ' Expected hours stay only on the last picada of an afternoon
                                    ' turn. A morning turn has already counted them in the morning
                                    ' loop.
                                    If Turno.Contains("MAÑANA") Or PicaNum < Npicadas Then Horatra = HoraCero

                                    Htrata = HoraCero : Htratarc = HoraCero
                                    ' Only the row of the last picada, Pfinta, computes the
                                    ' afternoon span and its extras. Earlier afternoon rows carry
                                    ' just their times and incidence.
                                    If PicaNum = Pfinta Then

                                        ' A last picada marked SACT or SACTO sends the span to its
                                        ' own counter, Htratarc or Htratarco, in place of normal
                                        ' afternoon work.
                                        If Cinc(PicaNum) <> "SACT" And Cinc(PicaNum) <> "SACTO" Then
                                            ' Afternoon work runs from the first to the last
                                            ' afternoon picada. If the last picada is an
                                            ' extra-hour one and there are more than two, it stops
                                            ' at the picada two before the last, so the extra pair
                                            ' is not counted twice. Example: 16:00, 19:00, 19:30
                                            ' extra, 21:00 extra gives 3:00.
                                            Htratar = Horam(Pfinta) - Horam(Pinita)
                                            Try
                                                If Cinc(Pfinta) = "PICADA HORA EXTRA" AndAlso Npicadas > 2 AndAlso Horam(Pfinta - 2) > Horam(Pinita) Then Htratar = Horam(Pfinta - 2) - Horam(Pinita)
                                            Catch ex As Exception
                                                ' The exception is rethrown with the indices and the
                                                ' person's name so an out-of-range index can be
                                                ' traced to its data.
                                                Throw New System.Exception(ex.Message & ". " &
                                                    "Pfinta: " & Pfinta.ToString & " Npicadas: " & Npicadas.ToString & " Pinita: " & Pinita.ToString &
                                                    " Cinc.length:" & Cinc.Length & " Horam.Length: " &
                                                    Horam.Length & " Persona" & Persona.APELLIDOSNOMBRE)
                                            End Try

                                            ' Le quitamos al total de horas hechas por la tarde las extras (descontadas del módulo de excepciones)
                                            If Cinc(Pfinta) = "PICADA HORA EXTRA" AndAlso Npicadas > 2 AndAlso Horam(Pfinta - 2) > Horam(Pinita) Then Htratar = Horam(Pfinta - 2) - Horam(Pinita)

                                            ' When this holds, the whole afternoon span becomes
                                            ' extra time and Htratar is cleared, so it is not also
                                            ' counted as afternoon work.
                                            If EsFiestaomes And Horario.FACTORVIESABDOM Or
                                                Fech.DayOfWeek = DayOfWeek.Friday And Horario.FACTORVIESABDOM And Turno.Contains("TARDE") = False And Horarios.DESCRIPCION.ToUpper.Contains("CURSO") = False Or
                                                Horarios.POSIBLEFINTARDE = HoraCero Then

                                                ' For REGIMEN INTERIOR the span rounds up to the
                                                ' next whole hour when it has more than 14 minutes,
                                                ' and is then doubled into time to compensate.
                                                ' Example: 2:20 becomes 3:00 and then 6:00, while
                                                ' 2:10 stays and gives 4:20. Other staff get the
                                                ' span times FACTOREXTRA2, split by
                                                ' HORAEXTRACOMPENSAMES.
                                                If Persona.ENUMERACIONES6.DESCRIPCION <> "REGIMEN INTERIOR" Then
                                                    ' Example: a 3:00 span with FACTOREXTRA2 1.5 gives
                                                    ' 4:30 of extras, sent to compensate or to keep
                                                    ' according to HORAEXTRACOMPENSAMES.
                                                    If Horario.HORAEXTRACOMPENSAMES = True Then
                                                        Horasextracom = TimeSpan.FromMilliseconds(Htratar.TotalMilliseconds * Horario.FACTOREXTRA2)
                                                    Else
                                                        Horasextragua = TimeSpan.FromMilliseconds(Htratar.TotalMilliseconds * Horario.FACTOREXTRA2)
                                                    End If
                                                Else
                                                    If Htratar.Minutes > 14 Then
                                                        Htratar = TimeSpan.Parse((Htratar.Hours + 1).ToString.PadLeft(2, "0") & ":00:00")
                                                    End If

                                                    Horasextracom = TimeSpan.FromMilliseconds(Htratar.TotalMilliseconds * 2)

                                                End If

                                                ' The span has been turned into extras, so it is
                                                ' removed from afternoon work.
                                                Htratar = HoraCero

                                            End If

                                            ' On an afternoon turn the afternoon span is the day's
                                            ' worked time, checked against HORASTRABAJOTARDE.
                                            If Turno.Contains("TARDE") = True Then
                                                Horatra = Horarios.HORASTRABAJOTARDE
                                                Htra = Htratar
                                                Htratar = HoraCero
                                            End If

                                        Else
                                            'SACT Conjunta
                                            If Cinc(PicaNum) = "SACT" Then Htratarc = Horam(Pfinta) - Horam(Pinita)
                                            ' The span from afternoon start to end goes into
                                            ' Htratarc or Htratarco. The totals below add these
                                            ' into Htratact and Htratacto.
                                            If Cinc(PicaNum) = "SACTO" Then Htratarco = Horam(Pfinta) - Horam(Pinita)

                                        End If

                                        ' If the course covers the whole afternoon, its time moves
                                        ' from Htratar to Horascurso. Otherwise only the course
                                        ' span is measured, and Htratar keeps the full afternoon.
                                        If POFINCurso > 0 Then
                                            If Pinita = POINICIOCurso And Pfinta = POFINCurso Then
                                                ' Example: course picadas at 16:00 and 18:00 that
                                                ' make up the whole afternoon move 2:00 from Htratar
                                                ' to Horascurso.
                                                Horascurso = Htratar : Htratar = HoraCero
                                            Else
                                                Horascurso = Horam(POFINCurso) - Horam(POINICIOCurso)
                                            End If
                                        End If

                                        ' Extra-hour last picada without the usher factor. On a
                                        ' holiday with APLICAFACTPERSONHAB, the whole span is
                                        ' multiplied by FACTORVIESABDOM. Otherwise brackets are
                                        ' applied.
                                        If Cinc(Pfinta) = "PICADA HORA EXTRA" Then
                                            If Horario.APLICAFACTORUJIER = False Then
                                                If Horario.APLICAFACTPERSONHAB And EsFiestaomes Then
                                                    ' Example: 16:00 to 20:00 with FACTORVIESABDOM 1.5
                                                    ' gives 6:00 to keep.
                                                    Horasextragua = TimeSpan.FromMilliseconds((Horam(Pfinta).TotalMilliseconds - Horam(Pinita).TotalMilliseconds) * Horario.FACTORVIESABDOM)
                                                Else

                                                    If Npicadas = 6 Then Htratar = Horam(Pfinta - 2) - Horam(Pinita)
                                                    ' Any value to compensate from earlier on this row
                                                    ' is dropped, because this path records extras to
                                                    ' keep only.
                                                    If Horasextracom <> HoraCero Then Horasextracom = HoraCero

                                                    ' These local copies let the bracket source switch
                                                    ' to Horario below without touching Horarios.
                                                    Dim Tramo1Inicio As TimeSpan? = Horarios.TRAMO1INICIO
                                                    Dim Tramo1Fin As TimeSpan? = Horarios.TRAMO1FIN
                                                    Dim Tramo1Factor As Decimal? = Horarios.TRAMO1FACTOR
                                                    Dim Tramo2Inicio As TimeSpan? = Horarios.TRAMO2INICIO
                                                    Dim Tramo2Fin As TimeSpan? = Horarios.TRAMO2FIN
                                                    Dim Tramo2Factor As Decimal? = Horarios.TRAMO2FACTOR

                                                    ' A zero TRAMO1INICIO on the schedule switches all
                                                    ' bracket data to the person's Horario. A Nothing
                                                    ' value compares as Nothing, which If treats as
                                                    ' False, so a null start keeps the schedule
                                                    ' brackets.
                                                    If Tramo1Inicio = HoraCero Then
                                                        Tramo1Inicio = Horario.HORAINICIOEXTRA1
                                                        Tramo1Fin = Horario.HORAFINEXTRA1
                                                        Tramo1Factor = Horario.FACTOREXTRA1
                                                        Tramo2Inicio = Horario.HORAINICIOEXTRA2
                                                        Tramo2Fin = Horario.HORAFINEXTRA2
                                                        Tramo2Factor = Horario.FACTOREXTRA2
                                                    End If

                                                    ' The start is before bracket 1. If the end is also
                                                    ' before it, the whole Htratar is stored at factor
                                                    ' 1. Otherwise the time is split into three parts.
                                                    ' Example: start 14:30, POSIBLEINICIOTARDE 15:30,
                                                    ' bracket 1 17:00–20:00 at 1.5, end 19:00. That
                                                    ' gives 1:00 × 2 = 2:00, plus 2:00 × 1.5 = 3:00,
                                                    ' plus 0 for bracket 2 starting at 20:00, so 5:00 to
                                                    ' keep. Time between POSIBLEINICIOTARDE and the
                                                    ' start of bracket 1 is not added by these parts.
                                                    If Horam(Pinita) <= Tramo1Inicio Then
                                                        If Horam(Pfinta) <= Tramo1Inicio Then
                                                            ' When the whole span ends before bracket 1 starts,
                                                            ' the full Htratar is kept at factor 1, and one
                                                            ' HORASEXTRAS record describes it from the first to
                                                            ' the last afternoon picada.
                                                            Horasextragua = Htratar

                                                            Dim newHorasExtras As New bdParlamento.HORASEXTRAS

                                                            newHorasExtras.FECHAHORAINICIO = Fech
                                                            newHorasExtras.FECHAHORAFIN = Fech
                                                            newHorasExtras.HORASASUMAR = Htratar
                                                            newHorasExtras.FACTOR = 1
                                                            newHorasExtras.DESCRIPCION = "SERVICIOS EXTRAORDINARIOS de " & Horam(Pinita).ToString & " a " & Horam(Pfinta).ToString
                                                            ListadoHorasExtra.Add(newHorasExtras)

                                                        Else

                                                            Dim Hextras1 As Double = 0
                                                            If Horarios.POSIBLEINICIOTARDE <> HoraCero Then
                                                                ' Example: a start at 14:30 with POSIBLEINICIOTARDE
                                                                ' 15:30 gives 1:00, doubled to 2:00. A start after
                                                                ' POSIBLEINICIOTARDE gives a negative value, which
                                                                ' Math.Max turns into zero.
                                                                Hextras1 = Math.Max(0, (Horarios.POSIBLEINICIOTARDE.Value.TotalMilliseconds - Horam(Pinita).TotalMilliseconds) * 2)
                                                            End If

                                                            ' Bracket 1 runs from its start to whichever comes
                                                            ' first, its end or the last picada, multiplied by
                                                            ' its factor. A last picada before the bracket start
                                                            ' gives zero once Math.Max is applied.
                                                            Dim Hextras2 As Double = Math.Max(0, CDbl((Math.Min(Horam(Pfinta).TotalMilliseconds, Tramo1Fin.Value.TotalMilliseconds) - Tramo1Inicio.Value.TotalMilliseconds) * Tramo1Factor))

                                                            Dim Hextras3 As Double = Math.Max(0, CDbl((Math.Min(Horam(Pfinta).TotalMilliseconds, Tramo2Fin.Value.TotalMilliseconds) - Tramo2Inicio.Value.TotalMilliseconds) * Tramo2Factor))

                                                            ' The three parts are summed into the total to keep.
                                                            ' Each nonzero part also gets its own HORASEXTRAS
                                                            ' record below, carrying its factor.
                                                            Horasextragua = TimeSpan.FromMilliseconds(Hextras1 + Hextras2 + Hextras3)

                                                            If Hextras1 <> 0 Then

                                                                Dim newHorasExtras As New bdParlamento.HORASEXTRAS

                                                                newHorasExtras.FECHAHORAINICIO = Fech
                                                                newHorasExtras.FECHAHORAFIN = Fech
                                                                newHorasExtras.HORASASUMAR = TimeSpan.FromMilliseconds(Hextras1)
                                                                ' The part before POSIBLEINICIOTARDE is recorded at
                                                                ' factor 2, and its DESCRIPCION runs from the first
                                                                ' afternoon picada to POSIBLEINICIOTARDE.
                                                                newHorasExtras.FACTOR = 2

                                                                newHorasExtras.DESCRIPCION = "SERVICIOS EXTRAORDINARIOS de " & Horam(Pinita).ToString & " a " & Horarios.POSIBLEINICIOTARDE.ToString
                                                                ListadoHorasExtra.Add(newHorasExtras)

                                                            End If

                                                            If Hextras2 <> 0 Then

                                                                Dim newHorasExtras As New bdParlamento.HORASEXTRAS

                                                                newHorasExtras.FECHAHORAINICIO = Fech
                                                                newHorasExtras.FECHAHORAFIN = Fech
                                                                newHorasExtras.HORASASUMAR = TimeSpan.FromMilliseconds(Hextras2)
                                                                ' FACTOR receives the nullable bracket factor
                                                                ' unchanged, so each record carries its own
                                                                ' bracket's multiplier.
                                                                newHorasExtras.FACTOR = Tramo1Factor
                                                                newHorasExtras.DESCRIPCION = "SERVICIOS EXTRAORDINARIOS de " & Tramo1Inicio.ToString & " al " & TimeSpan.FromMilliseconds(Math.Min(Horam(Pfinta).TotalMilliseconds, Tramo1Fin.Value.TotalMilliseconds)).ToString & " Factor x " & Tramo1Factor.ToString
                                                                ListadoHorasExtra.Add(newHorasExtras)
                                                            End If

                                                            If Hextras3 <> 0 Then

                                                                Dim newHorasExtras As New bdParlamento.HORASEXTRAS

                                                                newHorasExtras.FECHAHORAINICIO = Fech
                                                                newHorasExtras.FECHAHORAFIN = Fech
                                                                newHorasExtras.HORASASUMAR = TimeSpan.FromMilliseconds(Hextras3)
                                                                newHorasExtras.FACTOR = Tramo2Factor
                                                                newHorasExtras.DESCRIPCION = "SERVICIOS EXTRAORDINARIOS de " & Tramo2Inicio.ToString & " al " & TimeSpan.FromMilliseconds(Math.Min(Horam(Pfinta).TotalMilliseconds, Tramo2Fin.Value.TotalMilliseconds)).ToString &
                                                                    " Factor x " & Tramo2Factor.ToString
                                                                ListadoHorasExtra.Add(newHorasExtras)

                                                            End If

                                                        End If

                                                    Else

                                                        ' The start is inside or after bracket 1, so bracket
                                                        ' 1 is counted from the actual start rather than
                                                        ' from the bracket start.
                                                        Dim Hextras2 As Double = Math.Max(0, CDbl((Math.Min(Horam(Pfinta).TotalMilliseconds, Tramo1Fin.Value.TotalMilliseconds) - Horam(Pinita).TotalMilliseconds) * Tramo1Factor))

                                                        ' Bracket 2 is counted from its own start, as in the
                                                        ' branch above.
                                                        Dim Hextras3 As Double = Math.Max(0, CDbl((Math.Min(Horam(Pfinta).TotalMilliseconds, Tramo2Fin.Value.TotalMilliseconds) - Tramo2Inicio.Value.TotalMilliseconds) * Tramo2Factor))

                                                        Horasextragua = TimeSpan.FromMilliseconds(Hextras2 + Hextras3)

                                                        ' When neither bracket yields time and the last two
                                                        ' picadas are extra-hour ones, the plain time
                                                        ' between them is kept at factor 1.
                                                        If Hextras2 <= 0 And Hextras3 <= 0 And Cinc(Pfinta) = "PICADA HORA EXTRA" And Cinc(Pfinta - 1) = "PICADA HORA EXTRA" Then Horasextragua = TimeSpan.FromMilliseconds(Horam(Pfinta).TotalMilliseconds - Horam(Pfinta - 1).TotalMilliseconds)

                                                        If Hextras2 <> 0 Then
                                                            Dim newHorasExtras As New bdParlamento.HORASEXTRAS

                                                            newHorasExtras.FECHAHORAINICIO = Fech
                                                            newHorasExtras.FECHAHORAFIN = Fech
                                                            newHorasExtras.HORASASUMAR = TimeSpan.FromMilliseconds(Hextras2)
                                                            newHorasExtras.FACTOR = Tramo1Factor
                                                            newHorasExtras.DESCRIPCION = "SERVICIOS EXTRAORDINARIOS de " & Horam(Pinita).ToString & " al " & TimeSpan.FromMilliseconds(Math.Min(Horam(Pfinta).TotalMilliseconds, Tramo1Fin.Value.TotalMilliseconds)).ToString & " Factor x " & Tramo1Factor.ToString
                                                            ListadoHorasExtra.Add(newHorasExtras)
                                                        End If

                                                        If Hextras3 <> 0 Then
                                                            Dim newHorasExtras As New bdParlamento.HORASEXTRAS

                                                            newHorasExtras.FECHAHORAINICIO = Fech
                                                            newHorasExtras.FECHAHORAFIN = Fech
                                                            newHorasExtras.HORASASUMAR = TimeSpan.FromMilliseconds(Hextras3)
                                                            newHorasExtras.FACTOR = Tramo2Factor
                                                            newHorasExtras.DESCRIPCION = "SERVICIOS EXTRAORDINARIOS de " & Tramo2Inicio.ToString & " al " & TimeSpan.FromMilliseconds(Math.Min(Horam(Pfinta).TotalMilliseconds, Tramo2Fin.Value.TotalMilliseconds)).ToString & " Factor x " & Tramo2Factor.ToString
                                                            ListadoHorasExtra.Add(newHorasExtras)
                                                        End If

                                                    End If

                                                    ' With exactly six picadas, Htratar keeps the span
                                                    ' up to two picadas before the last. With fewer, all
                                                    ' of it has gone to extras.
                                                    If Npicadas < 6 Then Htratar = HoraCero

                                                End If
                                            Else

                                                ' When the last two picadas are both extra-hour
                                                ' ones, the span is measured from the second to last
                                                ' only. Rounding and doubling work as in the
                                                ' leading-pair case: 16:30 to 18:10 becomes 16:00 to
                                                ' 18:00, giving 4:00.
                                                If Cinc(Pfinta) = "PICADA HORA EXTRA" And Pinita < Pfinta - 1 And Cinc(Pfinta - 1) = "PICADA HORA EXTRA" Then Pinita = Pfinta - 1

                                                ' A span under 15 minutes, which is 900000 ms,
                                                ' yields no extras and no HORASEXTRAS record,
                                                ' although Htratar is still cleared below.
                                                If Horam(Pfinta).TotalMilliseconds - Horam(Pinita).TotalMilliseconds >= 900000 Then
                                                    Dim HoraInicio, Horafin As TimeSpan
                                                    HoraInicio = Horam(Pinita) : Horafin = Horam(Pfinta)

                                                    If HoraInicio.Minutes > 44 Then
                                                        HoraInicio = TimeSpan.FromHours(Horam(Pinita).Hours + 1)
                                                    Else
                                                        HoraInicio = TimeSpan.FromHours(Horam(Pinita).Hours)
                                                    End If

                                                    If Horafin.Minutes >= 15 Then
                                                        Horafin = TimeSpan.FromHours(Horam(Pfinta).Hours + 1)
                                                    Else
                                                        Horafin = TimeSpan.FromHours(Horam(Pfinta).Hours)
                                                    End If

                                                    Dim Hextras As Double
                                                    Hextras = (Horafin.TotalMilliseconds - HoraInicio.TotalMilliseconds) * 2

                                                    Horasextragua = TimeSpan.FromMilliseconds(Hextras)
                                                    Horasextracom = HoraCero

                                                    If Hextras <> 0 Then

                                                        Dim newHorasExtras As New bdParlamento.HORASEXTRAS

                                                        newHorasExtras.FECHAHORAINICIO = Fech
                                                        newHorasExtras.FECHAHORAFIN = Fech
                                                        newHorasExtras.HORASASUMAR = TimeSpan.FromMilliseconds(Hextras)
                                                        newHorasExtras.FACTOR = 2
                                                        newHorasExtras.DESCRIPCION = "SERVICIOS EXTRAORDINARIOS de " & HoraInicio.ToString & " a " & Horafin.ToString
                                                        ListadoHorasExtra.Add(newHorasExtras)

                                                    End If

                                                End If
                                                ' Under the usher factor the afternoon span is all
                                                ' extras, so no afternoon work is kept.
                                                Htratar = HoraCero
                                            End If
                                        End If

                                        If Cinc(PicaNum) = "GUARDIA" Or Cinc(PicaNum) = "DIA ANDALUCIA" Or Tipo(PicaNum) = "IGNORAR" Then
                                            If Pinima = Pinita And PicaNum = Npicadas Then
                                                ' Worked time runs from the afternoon start to the
                                                ' picada two before this last one. In every other
                                                ' case the day's time and extras are cleared.
                                                Htra = Horam(PicaNum - 2) - Horam(Pinita)
                                            Else
                                                Horatra = HoraCero : Htra = HoraCero
                                                Horasextracom = HoraCero : Horasextragua = HoraCero
                                            End If
                                        End If
                                        ' The row's extra columns show this picada's extras.
                                        Horabon = Horasextracom : Horabongua = Horasextragua

                                    End If

                                    ' The body converts Htra into extras at FACTORVIESABDOM and
                                    ' clears the row's work, balance, shortfall and expected
                                    ' hours. Maota then shows just the day name, without the TARDE
                                    ' prefix.
                                    If EsFiestaomes And Horario.FACTORVIESABDOM Then
                                        If Horario.HORAEXTRACOMPENSAMES = True Then
                                            Horabon = TimeSpan.FromMilliseconds(Htra.TotalMilliseconds * Horario.FACTORVIESABDOM)
                                            Horasextracom = Horabon
                                        Else
                                            Horabongua = TimeSpan.FromMilliseconds(Htra.TotalMilliseconds * Horario.FACTORVIESABDOM)
                                            Horasextragua = Horabon
                                        End If

                                        Htra = HoraCero : Dif = HoraCero : Horainc = HoraCero : Horatra = HoraCero
                                        Maota = y(Fech.DayOfWeek)
                                    End If

                                    ' Every afternoon row carries a balance, except the first
                                    ' picada of a day with several.
                                    If PicaNum > 1 Or PicaNum = 1 And Npicadas = 1 Then Dif = Htra - Horatra

                                    ' This repeats the earlier guard rule after the balance has
                                    ' been computed. It also clears Htratar, so the totals below
                                    ' receive no afternoon work from such a row.
                                    If Cinc(PicaNum) = "GUARDIA" Or Cinc(PicaNum) = "DIA ANDALUCIA" Or Tipo(PicaNum) = "IGNORAR" Then
                                        If Pinima = Pinita And PicaNum = Npicadas Then
                                            Htra = Horam(PicaNum - 2) - Horam(Pinita)
                                        Else
                                            Horatra = HoraCero : Htra = HoraCero
                                            Horasextracom = HoraCero : Horasextragua = HoraCero
                                            Htratar = HoraCero
                                        End If
                                    End If

                                    ' Totals add up per row. Only the row of the last picada
                                    ' carries nonzero work, expected time and course values, so
                                    ' each day counts once.
                                    Horatrat += Horatra : Htrat += Htra : Htratat += Htratar : Htratact += Htratarc : Htratacto += Htratarco
                                    ' Horascursot gains the course time here, once, on the row
                                    ' that set Horascurso.
                                    Horabont += Horabon : Horascursot += Horascurso : Horabonguat += Horabongua
                                    Dift += Dif

                                    ' A date group starts here only when the day has no morning
                                    ' picadas. Otherwise afternoon rows join the group opened in
                                    ' the morning loop.
                                    If PicaNum = 1 Then

                                        ' When the day had morning picadas, PicaNum never equals 1
                                        ' here, so these rows join the date group opened in the
                                        ' morning loop. On an afternoon turn, the first picada
                                        ' opens the group.
                                        Cabefech(BloquesPlantilla, Fech, Persona.NIF)

                                        PerFechaTurno = New FechaTurno
                                        ListaFechaPIAS.Add(PerFechaTurno)
                                        PerFechaTurno.DesFechaTurno = Fech.Day.ToString.PadLeft(2, "0") & "/" & Fech.Month.ToString.PadLeft(2, "0") & "/" & Fech.Year.ToString & "-" & Turno

                                        LisPicAsi = New List(Of PicadaAsistencia)
                                        PerFechaTurno.LisPicadasAsistencias = LisPicAsi

                                    End If

                                    ' One row block is written per afternoon picada, under the
                                    ' current date block.
                                    Datoshor(BloquesPlantilla, Persona.NIF, Fech)

                                    PicAsi = New PicadaAsistencia
                                    If Inci.Contains("FALTA PICADAS") = True OrElse Inci.Contains("AUSENTE") = True Then
                                        PicAsi.Color = "ROJO"
                                    End If

                                    LisPicAsi.Add(PicAsi)

                                    PicAsi.Fecha = Fech.Day.ToString.PadLeft(2, "0") & "/" & Fech.Month.ToString.PadLeft(2, "0") & "/" & Fech.Year.ToString

                                    PicAsi.Hora = HOR.Hours.ToString.PadLeft(2, "0") & ":" & HOR.Minutes.ToString.PadLeft(2, "0")
                                    If HOR < HoraCero Then
                                        PicAsi.Hora = "-" & HOR.Hours.ToString.PadLeft(2, "0") & ":" & Math.Abs(HOR.Minutes).ToString.PadLeft(2, "0")
                                    End If
                                    If HOR = HoraCero Then
                                        PicAsi.Hora = ""
                                    End If

                                    PicAsi.HoraReal = Hora.Hours.ToString.PadLeft(2, "0") & ":" & Hora.Minutes.ToString.PadLeft(2, "0")
                                    If Hora < HoraCero Then
                                        PicAsi.HoraReal = "-" & Hora.Hours.ToString.PadLeft(2, "0") & ":" & Math.Abs(Hora.Minutes).ToString.PadLeft(2, "0")
                                    End If
                                    If Hora = HoraCero Then
                                        PicAsi.HoraReal = ""
                                    End If

                                    PicAsi.Incidencia = Inci

                                    PicAsi.HorasATrabajar = Horatra.Hours.ToString.PadLeft(2, "0") & ":" & Horatra.Minutes.ToString.PadLeft(2, "0")
                                    If Horatra < HoraCero Then
                                        PicAsi.HorasATrabajar = "-" & Horatra.Hours.ToString.PadLeft(2, "0") & ":" & Math.Abs(Horatra.Minutes).ToString.PadLeft(2, "0")
                                    End If
                                    If Horatra = HoraCero Then
                                        PicAsi.HorasATrabajar = ""
                                    End If

                                    PicAsi.HorasTrabajadas = Htra.Hours.ToString.PadLeft(2, "0") & ":" & Htra.Minutes.ToString.PadLeft(2, "0")
                                    If Htra < HoraCero Then
                                        PicAsi.HorasTrabajadas = "-" & Htra.Hours.ToString.PadLeft(2, "0") & ":" & Math.Abs(Htra.Minutes).ToString.PadLeft(2, "0")
                                    End If
                                    If Htra = HoraCero Then
                                        PicAsi.HorasTrabajadas = ""
                                    End If

                                    PicAsi.HorasExtraACompensar = Horabon.Hours.ToString.PadLeft(2, "0") & ":" & Horabon.Minutes.ToString.PadLeft(2, "0")
                                    If Horabon < HoraCero Then
                                        PicAsi.HorasExtraACompensar = "-" & Horabon.Hours.ToString.PadLeft(2, "0") & ":" & Math.Abs(Horabon.Minutes).ToString.PadLeft(2, "0")
                                    End If
                                    If Horabon = HoraCero Then
                                        PicAsi.HorasExtraACompensar = ""
                                    End If

                                    PicAsi.HorasExtraAguardar = Horabongua.Hours.ToString.PadLeft(2, "0") & ":" & Horabongua.Minutes.ToString.PadLeft(2, "0")
                                    If Horabongua < HoraCero Then
                                        PicAsi.HorasExtraAguardar = "-" & Horabongua.Hours.ToString.PadLeft(2, "0") & ":" & Math.Abs(Horabongua.Minutes).ToString.PadLeft(2, "0")
                                    End If
                                    If Horabongua = HoraCero Then
                                        PicAsi.HorasExtraAguardar = ""
                                    End If

                                    PicAsi.Saldo = Dif.Hours.ToString.PadLeft(2, "0") & ":" & Dif.Minutes.ToString.PadLeft(2, "0")
                                    If Dif < HoraCero Then
                                        PicAsi.Saldo = "-" & Math.Abs(Dif.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Dif.Minutes).ToString.PadLeft(2, "0")
                                    End If
                                    If Dif = HoraCero Then
                                        PicAsi.Saldo = ""
                                    End If

                                    PicAsi.HorasRecuperables = Horainasis.Hours.ToString.PadLeft(2, "0") & ":" & Horainasis.Minutes.ToString.PadLeft(2, "0")
                                    If Horainasis < HoraCero Then
                                        PicAsi.HorasRecuperables = "-" & Horainasis.Hours.ToString.PadLeft(2, "0") & ":" & Math.Abs(Horainasis.Minutes).ToString.PadLeft(2, "0")
                                    End If
                                    If Horainasis = HoraCero Then
                                        PicAsi.HorasRecuperables = ""
                                    End If

                                    PicAsi.HorasIncumplimiento = Horainc.Hours.ToString.PadLeft(2, "0") & ":" & Horainc.Minutes.ToString.PadLeft(2, "0")
                                    If Horainc < HoraCero Then
                                        PicAsi.HorasIncumplimiento = "-" & Math.Abs(Horainc.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Horainc.Minutes).ToString.PadLeft(2, "0")
                                    End If
                                    If Horainc = HoraCero Then
                                        PicAsi.HorasIncumplimiento = ""
                                    End If

                                    PicAsi.HorasTrabajadasTarde = Htratar.Hours.ToString.PadLeft(2, "0") & ":" & Htratar.Minutes.ToString.PadLeft(2, "0")
                                    If Htratar < HoraCero Then
                                        PicAsi.HorasTrabajadasTarde = "-" & Htratar.Hours.ToString.PadLeft(2, "0") & ":" & Math.Abs(Htratar.Minutes).ToString.PadLeft(2, "0")
                                    End If
                                    If Htratar = HoraCero Then
                                        PicAsi.HorasTrabajadasTarde = ""
                                    End If

                                    ' Per-row extras are cleared so the next row does not show
                                    ' them again.
                                    Horabongua = HoraCero
                                    Horabon = HoraCero
                                    Horascurso = HoraCero

                                Next

                                ' The daily values are cleared after the afternoon rows, so
                                ' LeeAsistencias starts from zero.
                                Htra = HoraCero : Htratar = HoraCero : Htratarc = HoraCero : Htratarco = HoraCero : Horabon = HoraCero : Horabongua = HoraCero

                                'Leemos las asistencias
                                If ExistenAsistencias Then
                                    Dim ListaAsistencias As List(Of bdParlamento.ASISTENCIAS)
                                    ListaAsistencias = Persona.ASISTENCIAS.Where(Function(x) x.FECHA = Fech).ToList

                                    Dim LaPrimera As Boolean = False

                                    ' LaPrimera tells LeeAsistencias the day already has picada
                                    ' rows.
                                    If ListaPicadas.Count > 0 Then LaPrimera = True

                                    ' Pfinma and Pfinta are passed with the values left by the
                                    ' loops above. Turno and Horarios are the same ones the picada
                                    ' rows used.
                                    LeeAsistencias(bd, ListaAsistencias, Me.BloquesPlantilla, Persona, Fech, Horarios, LaPrimera, Turno, Pfinma, Pfinta)

                                    ' Htra and Inci are cleared after the asistencias are read,
                                    ' ready for the next day.
                                    Htra = HoraCero
                                    Inci = ""
                                End If

                            End If

                        End If

                    End If

                Next

                ' Horario is whichever schedule the last processed day used.
                Datostot(BloquesPlantilla, Horario)

                ' TotalMes is attached to PersonaDepar before its fields are set; the reference
                ' keeps the later assignments visible.
                Dim TotalMes As New TotalPeriodo

                PersonaDepar.TotalesPeriodo = TotalMes

                ' Totals print whole hours beyond a day. 40:30 is Days 1 and Hours 16, so 1 × 24 +
                ' 16 = 40.
                TotalMes.TotalHorasATrabajar = (Horatrat.Days * 24 + Horatrat.Hours).ToString & ":" & Horatrat.Minutes.ToString.PadLeft(2, "0")
                TotalMes.TotalHorasTrabajadas = (Htrat.Days * 24 + Htrat.Hours).ToString & ":" & Htrat.Minutes.ToString.PadLeft(2, "0")
                If Htrat < HoraCero Then
                    TotalMes.TotalHorasTrabajadas = "-" & Math.Abs(Htrat.Days * 24 + Htrat.Hours).ToString & ":" & Math.Abs(Htrat.Minutes).ToString.PadLeft(2, "0")
                End If

                ' When extras are not compensated monthly, the compensate total is zeroed. This
                ' also lowers the stored surplus below.
                If Horario.HORAEXTRACOMPENSAMES = False Then Horabont = HoraCero
                TotalMes.TotalHorasExtraACompensar = (Horabont.Days * 24 + Horabont.Hours).ToString & ":" & Horabont.Minutes.ToString.PadLeft(2, "0")
                TotalMes.TotalHorasExtraAguardar = (Horabonguat.Days * 24 + Horabonguat.Hours).ToString & ":" & Horabonguat.Minutes.ToString.PadLeft(2, "0")
                ' Saldoa here is the value Datostot computed: Htrat + Htratat - Horatrat +
                ' Horabont. Example: 150:00 worked, 3:00 additional, 147:00 expected and 2:00 to
                ' compensate give 8:00.
                TotalMes.TotalSaldo = (Saldoa.Days * 24 + Saldoa.Hours).ToString & ":" & Math.Abs(Saldoa.Minutes).ToString.PadLeft(2, "0")
                If Saldoa < HoraCero Then
                    TotalMes.TotalSaldo = "-" & Math.Abs(Saldoa.Days * 24 + Saldoa.Hours).ToString & ":" & Math.Abs(Saldoa.Minutes).ToString.PadLeft(2, "0")
                End If
                ' Horainasist uses the same sign handling as Saldoa, so a negative value gets a
                ' single leading minus.
                TotalMes.TotalHorasRecuperables = (Horainasist.Days * 24 + Horainasist.Hours).ToString & ":" & Math.Abs(Horainasist.Minutes).ToString.PadLeft(2, "0")
                If Horainasist < HoraCero Then
                    TotalMes.TotalHorasRecuperables = "-" & Math.Abs(Horainasist.Days * 24 + Horainasist.Hours).ToString & ":" & Math.Abs(Horainasist.Minutes).ToString.PadLeft(2, "0")
                End If
                ' Every Horainc value set in this method is zero or negative, so the total is
                ' printed with a leading minus unless it is zero.
                TotalMes.TotalHorasIncumplimiento = "-" & Math.Abs(Horainct.Days * 24 + Horainct.Hours).ToString & ":" & Math.Abs(Horainct.Minutes).ToString.PadLeft(2, "0")
                If Horainct = HoraCero Then TotalMes.TotalHorasIncumplimiento = (Horainct.Days * 24 + Horainct.Hours).ToString & ":" & Math.Abs(Horainct.Minutes).ToString.PadLeft(2, "0")
                TotalMes.TotalHorasTrabajadasTarde = (Htratat.Days * 24 + Htratat.Hours).ToString & ":" & Htratat.Minutes.ToString.PadLeft(2, "0")

                Dim ExisteHoraMes As Boolean
                ' The second clause is a plain overlap test: a record clashes when it starts on or
                ' before FechaFin and ends on or after FechaInicio. Records inside the range are
                ' already covered by it.
                ExisteHoraMes = Persona.HORASMES.Any(Function(x) (x.FECHAINICIO >= FechaInicio AndAlso x.FECHAFIN <= FechaFin) OrElse x.FECHAINICIO <= FechaFin AndAlso x.FECHAFIN >= FechaInicio)

                ' SaveChanges only runs after all persons, so this throw means nothing from this
                ' call is saved here. Entities added for earlier persons stay pending in bd.
                If ExisteHoraMes = True And ActualizoMes = True Then
                    Throw New System.Exception("Existe Horas Mes de " & Persona.APELLIDOSNOMBRE & "para las fechas elegidas, Elimine el registro Antes")
                End If

                ' Only negative totals enter the non-compliance list. Zero shortfall is left out.
                If Horainct.Ticks < 0 And Incumplimiento = True Then
                    ' The entry is added to the list before its fields are set; the list holds the
                    ' reference.
                    Dim Incumple As New PerIncumplimiento
                    ListaIncumplimiento.Add(Incumple)
                    Incumple.Nombre = Persona.APELLIDOSNOMBRE
                    ' Example: Horainct -5:30 gives "-5:30". Any days beyond 24 hours are folded
                    ' into the hour count.
                    Incumple.Tiempo = "-" & Math.Abs(Horainct.Days * 24 + Horainct.Hours).ToString & ":" & Math.Abs(Horainct.Minutes).ToString.PadLeft(2, "0")
                End If

                If ActualizoMes = True Then
                    Dim ElPerson As bdParlamento.PERSONAS
                    ' First throws if the person is missing. The tracked entity is needed so the
                    ' new rows are attached to bd.
                    ElPerson = bd.PERSONAS.First(Function(x) x.IDPERSONA = Persona.IDPERSONA)

                    Dim HorasMes As New bdParlamento.HORASMES
                    ' FECHAINICIO is the possibly moved start, so for a person who joined
                    ' mid-range the record begins at FECHAALTA.
                    HorasMes.IDPERSONA = Persona.IDPERSONA
                    HorasMes.FECHAINICIO = FechaInicio
                    HorasMes.FECHAFIN = FechaFin
                    HorasMes.HORASJORNADAHABITUAL = Horatrat
                    ' Example: Htrat 150:00 and Htratat 3:00 are stored together as 153:00.
                    HorasMes.HORASTRABAJADASJORNADAHABITUAL = Htrat + Htratat
                    HorasMes.SALDOJORNADAHABITUAL = Saldoa
                    HorasMes.HORASTRABAJADASFUERAJORNADAHABITUALEXTX1 = Horabonguat
                    HorasMes.HORASCURSOS = Horascursot

                    HorasMes.SALDOHORASRECUPERABLES = Horainasist

                    'AÑADO LAS PRIMERAS EXTRAS QUE LLEVA EL PRIMER MES
                    If Horario.APLICAFACTPERSONHAB = True Then

                        Dim NuevaHoraExtra As New bdParlamento.HORASEXTRAS

                        ' The surplus is dated the day after the period, so a period ending 31
                        ' March stores it on 1 April.
                        NuevaHoraExtra.FECHAHORAINICIO = FechaFin.AddDays(1)
                        NuevaHoraExtra.FECHAHORAFIN = FechaFin.AddDays(1)

                        ' The surplus joins balance, extras to keep and extras to compensate. It
                        ' also replaces the stored SALDOJORNADAHABITUAL.
                        NuevaHoraExtra.HORASASUMAR = Saldoa + Horabonguat + Horabont

                        HorasMes.SALDOJORNADAHABITUAL = Saldoa + Horabonguat + Horabont

                        ' The surplus is stored at factor 1, and its DESCRIPCION names the month
                        ' of FechaFin.
                        NuevaHoraExtra.FACTOR = 1
                        NuevaHoraExtra.DESCRIPCION = "Superávit mes de " & FechaFin.MesCastellano()
                        ListadoHorasExtra.Add(NuevaHoraExtra)
                    End If

                    If ListadoHorasExtra Is Nothing = False Then
                        ' ElPerson is tracked by bd, so adding each record to its HORASEXTRAS
                        ' collection puts that record into the context. The single SaveChanges
                        ' after the loop writes them.
                        For Each Lista In ListadoHorasExtra.ToList
                            ElPerson.HORASEXTRAS.Add(Lista)
                        Next
                    End If

                    ' Saldoa is cleared once stored, so it is not carried into the next person's
                    ' opening balance.
                    Saldoa = HoraCero

                    ' Adding the record through the tracked ElPerson links HORASMES to bd in the
                    ' same way.
                    ElPerson.HORASMES.Add(HorasMes)

                End If

            Next

            ' Only the last person's Horatrat reaches HorasTraPeriodo, stored in ticks.
            Me.ListadoDePicadas.HorasTraPeriodo = Horatrat.Ticks

            ' One SaveChanges covers the HORASMES and HORASEXTRAS records of every person. A throw
            ' anywhere before it leaves all of them unsaved for this call.
            If ActualizoMes = True Then
                bd.SaveChanges()
            End If

            If Incumplimiento = False Then

                ' The old file is removed first so it is replaced rather than added to.
                If File.Exists(FicheroDestino) = True Then File.Delete(FicheroDestino)
                ' The blocks are passed as an array, in the order they were appended during the
                ' loops.
                xhtml.CrearXHTML(pl.FICHEROS.FICHERO, FicheroDestino, BloquesPlantilla.ToArray)

            Else

                ' The spreadsheet path writes no XHTML, but ListadoDePicadas is still filled and
                ' returned.
                Dim excelWorkBook As New DevExpress.Spreadsheet.Workbook()

                ' First throws if no LISINCU template exists. The workbook is read and written as
                ' Xls, and names start on row 6.
                Dim Fichero() As Byte = bd.PLANTILLAS.First(Function(x) x.CODIGO = "LISINCU").FICHEROS.FICHERO
                excelWorkBook.LoadDocument(Fichero, DevExpress.Spreadsheet.DocumentFormat.Xls)
                ' The sheet name keeps its trailing space.
                excelWorkBook.Worksheets(0).Name = "INCUMPLIMIENTO "
                ' Substring(0, 10) assumes the current culture prints the date in ten characters,
                ' such as dd/MM/yyyy. FechaInicio here is the last person's start, which FECHAALTA
                ' may have moved forward.
                excelWorkBook.Worksheets(0).Cells("C1").Value = "INCUMPLIMIENTO DEL " & FechaInicio.ToString.Substring(0, 10) & " AL " & FechaFin.ToString.Substring(0, 10)

                Dim i As Integer = 6

                For Each Per In ListaIncumplimiento.ToList
                    ' Example: three persons with a shortfall fill rows 6 to 8, with names in
                    ' column A and times in column B.
                    excelWorkBook.Worksheets(0).Cells("A" & i.ToString).Value = Per.Nombre
                    excelWorkBook.Worksheets(0).Cells("B" & i.ToString).Value = Per.Tiempo

                    i = i + 1
                Next

                ' WriteAllBytes replaces any existing file at FicheroDestino with the saved
                ' workbook.
                File.WriteAllBytes(FicheroDestino, excelWorkBook.SaveDocument(DevExpress.Spreadsheet.DocumentFormat.Xls))

            End If
            ' The splash is closed here on the success path before returning; the Catch closes it
            ' on the error path.
            If Background = False AndAlso DXSplashScreen.IsActive = True Then DXSplashScreen.Close()

            ' The returned object is the ListadoDePicadas member, filled in place during the loop.
            ' HorasTraPeriodo is in ticks, so 7:00 is stored as 252000000000.
            Return ListadoDePicadas
        Catch ex As Exception

            ' The splash is closed before the e-mail is queued, so a failure while queuing does
            ' not leave it open.
            If Background = False AndAlso DXSplashScreen.IsActive = True Then DXSplashScreen.Close()

            ' The empty-selection error is the only one not sent by mail.
            If ex.Message <> "Antes debe seleccionar una persona" Then GeneraRegistroCorreoExcepcion(bd, ex, "En GeneraXHTMLPicadasEF")

            ' The new exception has no InnerException, so the original type and stack trace end
            ' here. For every error except the empty-selection one, the stack trace is kept in the
            ' queued e-mail.
            Throw New System.Exception(ex.Message)

        End Try

    End Function

End Class
