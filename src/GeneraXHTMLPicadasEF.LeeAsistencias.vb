' Turns one person's attendance records for a single date and shift into rows of an attendance
' report. LeeAsistencias filters the records, looks up each one's incident in the database, and
' derives worked, scheduled and recoverable hours from the incident kind and the day's schedule in
' HorarioFecha. Every record but the last produces its own row at once. The last record is added
' to the running totals and written after the loop. The working values and totals are class-level
' fields shared with Cabefech and Datoshor, which run before each row is appended to
' ListaFechaPIAS.
Imports bdParlamento
Imports tsl5
Partial Public Class GeneraXHTMLPicadasEF

    ''' <summary>
    ''' Reads and writes class fields instead of returning values, so results depend on what earlier
    ''' calls left in fields such as Htra, Htratar and the running totals. Pfinma and Pfinta are
    ''' Integers used as flags. In the test below, Pfinma And (Turno = "MAÑANA") is nonzero, and so
    ''' True, only when Pfinma is nonzero and the shift is exactly MAÑANA. Any exception, including
    ''' one from a missing incident, stops processing and is shown in a message box.
    ''' </summary>
    Private Sub LeeAsistencias(ByVal bd As parlamentoEntities, ByVal Asistencias As List(Of ASISTENCIAS), ByVal BloquesPlantilla As List(Of tsl5.BloquesXHTML), ByVal Persona As PERSONAS, ByVal Fecha As Date, ByVal HorarioFecha As EXCEPCIONESHORARIOS, ByVal Haypicadas As Boolean, ByVal Turno As String, ByVal Pfinma As Integer, ByVal Pfinta As Integer)
        Try
            ' i is the 1-based position of the current record and decides which record is the last
            ' one, the one handled after the loop.
            Dim i As Integer = 0
            ' Incidents of type IGNORAR are dropped before counting, so i and Asistencias.Count
            ' refer to the filtered list. If none remain, no row is written.
            Asistencias = Asistencias.Where(Function(x) x.INCIDENCIASCONTROLHORARIO.TIPOINCIDENCIA.DESCRIPCION <> "IGNORAR").ToList
            If Asistencias.Count = 0 Then Exit Sub
            For Each cs In Asistencias
                i = i + 1
                ' Recoverable hours are reset for every record, but Htra and Htratar are not. A
                ' record whose incident is neither NORMAL nor INASISTENCIA keeps the values left
                ' by the previous record or call.
                Horainasis = HoraCero
                ' Any shift name containing TARDE takes the afternoon schedule as hours to work;
                ' other shifts take the morning schedule in the branches below.
                If Turno.Contains("TARDE") Then
                    Horatra = HorarioFecha.HORASTRABAJOTARDE
                End If
                ' Without clock-ins, every record gets the full scheduled hours. With clock-ins,
                ' only the first record of the shift does, and not even that one when the matching
                ' Pfinma or Pfinta flag is set.
                If Haypicadas = False Then
                    If Turno.Contains("TARDE") = False Then Horatra = HorarioFecha.HORASTRABAJOMAÑANA
                    Hora = HoraCero
                    HOR = HoraCero
                Else
                    ' Here the flags apply only when the shift equals MAÑANA or TARDE exactly; a
                    ' name such as MAÑANA Y TARDE matches neither, although it passes the
                    ' Contains("TARDE") tests elsewhere.
                    If (i > 1) Or (Pfinma And (Turno = "MAÑANA")) Or (Pfinta And (Turno = "TARDE")) Then
                        Horatra = HoraCero
                    Else
                        If Turno.Contains("TARDE") = False Then Horatra = HorarioFecha.HORASTRABAJOMAÑANA
                        Hora = HoraCero
                        HOR = HoraCero
                        Maota = ""
                    End If
                End If
                ' First throws when no incident has this id, which ends the whole method in the
                ' Catch below.
                Dim IncidenciaOBJ As INCIDENCIASCONTROLHORARIO = bd.INCIDENCIASCONTROLHORARIO.Where(Function(x) (x.IDINCIDENCIA = cs.IDINCIDENCIACONTROLHORARIO)).First
                If IncidenciaOBJ.ENUMERACIONES.DESCRIPCION = "NORMAL" Then
                    ' Per-day hours are the _D tick totals divided by NUMERODEDIAS:
                    ' 504,000,000,000 ticks (14 hours) over 2 days gives 07:00. Both _D values
                    ' must be present and at least one hour value nonzero; otherwise morning hours
                    ' fall back to zero. A NUMERODEDIAS of zero makes the conversion fail and ends
                    ' in the Catch.
                    If (cs.HORASTRABAJADASMAÑANA_D IsNot Nothing) AndAlso (cs.HORASTRABAJADASTARDE_D IsNot Nothing) _
                      AndAlso (cs.HORASTRABAJADASMAÑANA <> HoraCero OrElse cs.HORASTRABAJADASTARDE <> HoraCero) Then
                        If cs.HORASTRABAJADASMAÑANA_D IsNot Nothing Then Htra = TimeSpan.FromTicks(cs.HORASTRABAJADASMAÑANA_D / cs.NUMERODEDIAS)
                        If cs.HORASTRABAJADASTARDE_D IsNot Nothing Then Htratar = TimeSpan.FromTicks(cs.HORASTRABAJADASTARDE_D / cs.NUMERODEDIAS)
                    Else
                        Htra = HoraCero
                    End If
                    ' A zero result is replaced by the scheduled morning hours when the record
                    ' carries no hours at all, or when the incident compensates the schedule.
                    If (Htra = HoraCero And cs.HORASTRABAJADASMAÑANA = HoraCero And cs.HORASTRABAJADASTARDE = HoraCero) Or
                       ((Htra = HoraCero) And IncidenciaOBJ.COMPENSAHORASHORARIO) Then
                        Htra = HorarioFecha.HORASTRABAJOMAÑANA
                    End If
                    ' Afternoon hours are taken from the tick total whenever the afternoon value
                    ' is positive, even when the check above did not pass.
                    If cs.HORASTRABAJADASTARDE > HoraCero Then
                        Htratar = TimeSpan.FromTicks(cs.HORASTRABAJADASTARDE_D / cs.NUMERODEDIAS)
                    End If
                    ' A fixed HORASACOMPENSAR on the incident only fills in when nothing above
                    ' produced hours.
                    If (IncidenciaOBJ.HORASACOMPENSAR > HoraCero) And (Htra = HoraCero) Then
                        Htra = IncidenciaOBJ.HORASACOMPENSAR
                    End If
                    ' For afternoon shifts, a compensating incident that still has zero hours
                    ' takes the afternoon schedule.
                    If (Turno.Contains("TARDE")) Then
                        If (Htra = HoraCero And IncidenciaOBJ.COMPENSAHORASHORARIO) Then
                            Htra = HorarioFecha.HORASTRABAJOTARDE
                        End If

                    End If
                End If
                ' Absences report positive worked hours and the same amount as negative
                ' recoverable hours. With no morning hours, the whole obligatory morning counts:
                ' 09:00 to 14:00 gives Htra 05:00 and Horainasis -05:00. A negative morning value
                ' is split per day the same way; a positive one gives zero.
                If IncidenciaOBJ.ENUMERACIONES.DESCRIPCION = "INASISTENCIA" Then
                    If cs.HORASTRABAJADASMAÑANA = HoraCero Then
                        Dim HO = (HorarioFecha.OBLIGADOFINMAÑANA) - (HorarioFecha.OBLIGADOINICIOMAÑANA)
                        Htra = HO
                        Horainasis = -HO
                    Else
                        If cs.HORASTRABAJADASMAÑANA < HoraCero Then
                            Htra = -TimeSpan.FromTicks(cs.HORASTRABAJADASMAÑANA_D / cs.NUMERODEDIAS)
                            Horainasis = TimeSpan.FromTicks(cs.HORASTRABAJADASMAÑANA_D / cs.NUMERODEDIAS)
                        Else
                            Htra = HoraCero
                        End If
                    End If
                End If
                ' Inci ends up holding the last record's description, which the row written after
                ' the loop uses.
                Inci = IncidenciaOBJ.DESCRIPCION
                ' Htratinc adds every record's Htra here. Htrat adds the same amounts in two
                ' places: inside the branch below for earlier records, and after the loop for the
                ' last one.
                Htratinc = Htratinc + Htra
                ' Hora and HOR start every record at zero; the formatting below turns a zero into
                ' an empty column.
                Hora = HoraCero
                HOR = HoraCero
                ' Every record except the last is written here with its own header and date group.
                ' The last one falls through to the code after the loop, so a single record goes
                ' straight there.
                If i < Asistencias.Count Then
                    ' Saldo is worked minus scheduled hours, but only when the record holds some
                    ' hours; otherwise it stays empty. Horatra is cleared before formatting, so
                    ' these rows show no hours to work.
                    If cs.HORASTRABAJADASMAÑANA <> HoraCero Or cs.HORASTRABAJADASTARDE <> HoraCero Then
                        Dif = Htra - Horatra
                    Else
                        Dif = HoraCero
                    End If
                    Horatra = HoraCero
                    Htrat = Htrat + Htra
                    Horainasist = Horainasist + Horainasis
                    Cabefech(BloquesPlantilla, Fecha, Persona.NIF)
                    ' Each row gets a new FechaTurno with its own list, added to ListaFechaPIAS
                    ' before it is filled; PicAsi is added to that list and filled in afterwards.
                    PerFechaTurno = New FechaTurno
                    LisPicAsi = New List(Of PicadaAsistencia)
                    PerFechaTurno.LisPicadasAsistencias = LisPicAsi
                    ListaFechaPIAS.Add(PerFechaTurno)
                    ' Day and month are zero-padded to two digits and the year is written as is,
                    ' separated by slashes.
                    PerFechaTurno.DesFechaTurno = Fecha.Day.ToString.PadLeft(2, "0") & "/" & Fecha.Month.ToString.PadLeft(2, "0") & "/" & Fecha.Year.ToString
                    Datoshor(BloquesPlantilla, Persona.NIF, Fecha)
                    PicAsi = New PicadaAsistencia
                    ' Rows whose incident description contains FALTA PICADAS or AUSENTE are marked
                    ' ROJO; other rows keep whatever Color defaults to.
                    If Inci.Contains("FALTA PICADAS") OrElse Inci.Contains("AUSENTE") Then PicAsi.Color = "ROJO"
                    LisPicAsi.Add(PicAsi)
                    PicAsi.Fecha = Fecha.Day.ToString.PadLeft(2, "0") & "/" & Fecha.Month.ToString.PadLeft(2, "0") & "/" & Fecha.Year.ToString
                    ' Each duration is printed as hh:mm from the Hours and Minutes components
                    ' only, so spans of 24 hours or more lose their whole days (26:15 prints as
                    ' 02:15). Negative values get a leading minus with the absolute hours, and an
                    ' exact zero becomes an empty column.
                    PicAsi.Hora = HOR.Hours.ToString.PadLeft(2, "0") & ":" & HOR.Minutes.ToString.PadLeft(2, "0")
                    If HOR < HoraCero Then PicAsi.Hora = "-" & Math.Abs(HOR.Hours).ToString.PadLeft(2, "0") & ":" & HOR.Minutes.ToString.PadLeft(2, "0")
                    If HOR = HoraCero Then PicAsi.Hora = ""
                    PicAsi.HoraReal = Hora.Hours.ToString.PadLeft(2, "0") & ":" & Hora.Minutes.ToString.PadLeft(2, "0")
                    If Hora < HoraCero Then PicAsi.HoraReal = "-" & Math.Abs(Hora.Hours).ToString.PadLeft(2, "0") & ":" & Hora.Minutes.ToString.PadLeft(2, "0")
                    If Hora = HoraCero Then PicAsi.HoraReal = ""
                    PicAsi.Incidencia = Inci
                    PicAsi.HorasATrabajar = Horatra.Hours.ToString.PadLeft(2, "0") & ":" & Horatra.Minutes.ToString.PadLeft(2, "0")
                    If Horatra < HoraCero Then PicAsi.HorasATrabajar = "-" & Math.Abs(Horatra.Hours).ToString.PadLeft(2, "0") & ":" & Horatra.Minutes.ToString.PadLeft(2, "0")
                    If Horatra = HoraCero Then PicAsi.HorasATrabajar = ""
                    PicAsi.HorasTrabajadas = Htra.Hours.ToString.PadLeft(2, "0") & ":" & Htra.Minutes.ToString.PadLeft(2, "0")
                    If Htra < HoraCero Then PicAsi.HorasTrabajadas = "-" & Math.Abs(Htra.Hours).ToString.PadLeft(2, "0") & ":" & Htra.Minutes.ToString.PadLeft(2, "0")
                    If Htra = HoraCero Then PicAsi.HorasTrabajadas = ""
                    PicAsi.HorasExtraACompensar = Horabon.Hours.ToString.PadLeft(2, "0") & ":" & Horabon.Minutes.ToString.PadLeft(2, "0")
                    If Horabon < HoraCero Then PicAsi.HorasExtraACompensar = "-" & Math.Abs(Horabon.Hours).ToString.PadLeft(2, "0") & ":" & Horabon.Minutes.ToString.PadLeft(2, "0")
                    If Horabon = HoraCero Then PicAsi.HorasExtraACompensar = ""
                    PicAsi.HorasExtraAguardar = Horabongua.Hours.ToString.PadLeft(2, "0") & ":" & Horabongua.Minutes.ToString.PadLeft(2, "0")
                    If Horabongua < HoraCero Then PicAsi.HorasExtraAguardar = "-" & Math.Abs(Horabongua.Hours).ToString.PadLeft(2, "0") & ":" & Horabongua.Minutes.ToString.PadLeft(2, "0")
                    If Horabongua = HoraCero Then PicAsi.HorasExtraAguardar = ""
                    PicAsi.Saldo = Dif.Hours.ToString.PadLeft(2, "0") & ":" & Dif.Minutes.ToString.PadLeft(2, "0")
                    ' For Saldo the minutes are also made absolute, so -1:30 prints as -01:30.
                    If Dif < HoraCero Then PicAsi.Saldo = "-" & Math.Abs(Dif.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Dif.Minutes).ToString.PadLeft(2, "0")
                    If Dif = HoraCero Then PicAsi.Saldo = ""
                    PicAsi.HorasRecuperables = Horainasis.Hours.ToString.PadLeft(2, "0") & ":" & Horainasis.Minutes.ToString.PadLeft(2, "0")
                    If Horainasis < HoraCero Then PicAsi.HorasRecuperables = "-" & Math.Abs(Horainasis.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Horainasis.Minutes).ToString.PadLeft(2, "0")
                    If Horainasis = HoraCero Then PicAsi.HorasRecuperables = ""
                    PicAsi.HorasIncumplimiento = Horainc.Hours.ToString.PadLeft(2, "0") & ":" & Horainc.Minutes.ToString.PadLeft(2, "0")
                    If Horainc < HoraCero Then PicAsi.HorasIncumplimiento = "-" & Math.Abs(Horainc.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Horainc.Minutes).ToString.PadLeft(2, "0")
                    If Horainc = HoraCero Then PicAsi.HorasIncumplimiento = ""
                    PicAsi.HorasTrabajadasTarde = Htratar.Hours.ToString.PadLeft(2, "0") & ":" & Htratar.Minutes.ToString.PadLeft(2, "0")
                    If Htratar < HoraCero Then PicAsi.HorasTrabajadasTarde = "-" & Math.Abs(Htratar.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Htratar.Minutes).ToString.PadLeft(2, "0")
                    If Htratar = HoraCero Then PicAsi.HorasTrabajadasTarde = ""
                End If
            Next
            ' After the loop the variables still hold the last record's values; they go into the
            ' running totals and into one more row.
            Horatrat = Horatrat + Horatra
            Htrat = Htrat + Htra
            ' Unlike the rows in the loop, this Saldo is computed even when the record holds no
            ' hours, and only this Dif is added to Dift.
            Dif = Htra - Horatra
            Htratat = Htratat + Htratar
            Htratacto = Htratacto + Htratarco
            Horabont = Horabont + Horabon
            Horabonguat = Horabonguat + Horabongua
            ' Horainc is set to zero before it is added, so Horainct does not change here and
            ' HorasIncumplimiento is empty in this row.
            Horainc = HoraCero
            Horainct = Horainct + Horainc
            Horainasist = Horainasist + Horainasis
            Dift = Dift + Dif
            Cabefech(BloquesPlantilla, Fecha, Persona.NIF)
            ' Two FechaTurno entries with the same date are added. The row goes into the first
            ' one's list through LisPicAsi; the second gets only its date text.
            PerFechaTurno = New FechaTurno
            LisPicAsi = New List(Of PicadaAsistencia)
            PerFechaTurno.LisPicadasAsistencias = LisPicAsi
            ListaFechaPIAS.Add(PerFechaTurno)
            PerFechaTurno.DesFechaTurno = Fecha.Day.ToString.PadLeft(2, "0") & "/" & Fecha.Month.ToString.PadLeft(2, "0") & "/" & Fecha.Year.ToString
            Datoshor(BloquesPlantilla, Persona.NIF, Fecha)
            PerFechaTurno = New FechaTurno
            ListaFechaPIAS.Add(PerFechaTurno)
            PerFechaTurno.DesFechaTurno = Fecha.Day.ToString.PadLeft(2, "0") & "/" & Fecha.Month.ToString.PadLeft(2, "0") & "/" & Fecha.Year.ToString
            PicAsi = New PicadaAsistencia
            If Inci.Contains("FALTA PICADAS") OrElse Inci.Contains("AUSENTE") Then PicAsi.Color = "ROJO"
            LisPicAsi.Add(PicAsi)
            PicAsi.Fecha = Fecha.Day.ToString.PadLeft(2, "0") & "/" & Fecha.Month.ToString.PadLeft(2, "0") & "/" & Fecha.Year.ToString
            PicAsi.Hora = HOR.Hours.ToString.PadLeft(2, "0") & ":" & HOR.Minutes.ToString.PadLeft(2, "0")
            If HOR < HoraCero Then PicAsi.Hora = "-" & Math.Abs(HOR.Hours).ToString.PadLeft(2, "0") & ":" & HOR.Minutes.ToString.PadLeft(2, "0")
            If HOR = HoraCero Then PicAsi.Hora = ""
            PicAsi.HoraReal = Hora.Hours.ToString.PadLeft(2, "0") & ":" & Hora.Minutes.ToString.PadLeft(2, "0")
            If Hora < HoraCero Then PicAsi.HoraReal = "-" & Math.Abs(Hora.Hours).ToString.PadLeft(2, "0") & ":" & Hora.Minutes.ToString.PadLeft(2, "0")
            If Hora = HoraCero Then PicAsi.HoraReal = ""
            PicAsi.Incidencia = Inci
            PicAsi.HorasATrabajar = Horatra.Hours.ToString.PadLeft(2, "0") & ":" & Horatra.Minutes.ToString.PadLeft(2, "0")
            If Horatra < HoraCero Then PicAsi.HorasATrabajar = "-" & Math.Abs(Horatra.Hours).ToString.PadLeft(2, "0") & ":" & Horatra.Minutes.ToString.PadLeft(2, "0")
            If Horatra = HoraCero Then PicAsi.HorasATrabajar = ""
            PicAsi.HorasTrabajadas = Htra.Hours.ToString.PadLeft(2, "0") & ":" & Htra.Minutes.ToString.PadLeft(2, "0")
            If Htra < HoraCero Then PicAsi.HorasTrabajadas = "-" & Math.Abs(Htra.Hours).ToString.PadLeft(2, "0") & ":" & Htra.Minutes.ToString.PadLeft(2, "0")
            If Htra = HoraCero Then PicAsi.HorasTrabajadas = ""
            PicAsi.HorasExtraACompensar = Horabon.Hours.ToString.PadLeft(2, "0") & ":" & Horabon.Minutes.ToString.PadLeft(2, "0")
            If Horabon < HoraCero Then PicAsi.HorasExtraACompensar = "-" & Math.Abs(Horabon.Hours).ToString.PadLeft(2, "0") & ":" & Horabon.Minutes.ToString.PadLeft(2, "0")
            If Horabon = HoraCero Then PicAsi.HorasExtraACompensar = ""
            PicAsi.HorasExtraAguardar = Horabongua.Hours.ToString.PadLeft(2, "0") & ":" & Horabongua.Minutes.ToString.PadLeft(2, "0")
            If Horabongua < HoraCero Then PicAsi.HorasExtraAguardar = "-" & Math.Abs(Horabongua.Hours).ToString.PadLeft(2, "0") & ":" & Horabongua.Minutes.ToString.PadLeft(2, "0")
            If Horabongua = HoraCero Then PicAsi.HorasExtraAguardar = ""
            PicAsi.Saldo = Dif.Hours.ToString.PadLeft(2, "0") & ":" & Dif.Minutes.ToString.PadLeft(2, "0")
            If Dif < HoraCero Then PicAsi.Saldo = "-" & Math.Abs(Dif.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Dif.Minutes).ToString.PadLeft(2, "0")
            If Dif = HoraCero Then PicAsi.Saldo = ""
            PicAsi.HorasRecuperables = Horainasis.Hours.ToString.PadLeft(2, "0") & ":" & Horainasis.Minutes.ToString.PadLeft(2, "0")
            If Horainasis < HoraCero Then PicAsi.HorasRecuperables = "-" & Math.Abs(Horainasis.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Horainasis.Minutes).ToString.PadLeft(2, "0")
            If Horainasis = HoraCero Then PicAsi.HorasRecuperables = ""
            PicAsi.HorasIncumplimiento = Horainc.Hours.ToString.PadLeft(2, "0") & ":" & Horainc.Minutes.ToString.PadLeft(2, "0")
            If Horainc < HoraCero Then PicAsi.HorasIncumplimiento = "-" & Math.Abs(Horainc.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Horainc.Minutes).ToString.PadLeft(2, "0")
            If Horainc = HoraCero Then PicAsi.HorasIncumplimiento = ""
            PicAsi.HorasTrabajadasTarde = Htratar.Hours.ToString.PadLeft(2, "0") & ":" & Htratar.Minutes.ToString.PadLeft(2, "0")
            If Htratar < HoraCero Then PicAsi.HorasTrabajadasTarde = "-" & Math.Abs(Htratar.Hours).ToString.PadLeft(2, "0") & ":" & Math.Abs(Htratar.Minutes).ToString.PadLeft(2, "0")
            If Htratar = HoraCero Then PicAsi.HorasTrabajadasTarde = ""

        Catch ex As Exception
            ' The message and stack trace are shown and the method returns. Entries already added
            ' to ListaFechaPIAS and totals already updated stay as they are.
            MsgBox(ex.Message & ex.StackTrace)
        End Try
    End Sub

End Class
