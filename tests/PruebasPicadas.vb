''' <summary>
''' GeneraXHTMLPicadasEF.Generar: the clock-in listing, the month's hours and the noncompliance
''' list, over a schedule obliged 09:00-14:00 with 7 hours to work (see Datos.NuevaPersona).
''' </summary>
Public Class PruebasPicadas

    <Fact>
    Public Sub Generar_EscribeElListadoXHTMLYDevuelveLosTotales()
        ' The data is saved through one Conexion and the listing is generated through a fresh one,
        ' so Generar builds from what SaveChanges stored and not from entities still tracked here.
        Dim bd = Conexion()
        Dim Dep = NuevoDep("Administración")
        Dim a = NuevaPersona(bd, Dep, "MUÑOZ")
        Pica(a, #3/2/2037#, "08:00", "15:00")
        Pica(a, #3/3/2037#, "08:10", "15:20")
        bd.SaveChanges()

        bd = Conexion()
        Dim Fichero = Temporal(".xhtml")
        ' The period includes both ends, so the 3rd is listed too.
        Dim Listado = New GeneraXHTMLPicadasEF(Plantilla(bd, "LISTPICA")).Generar(bd, #3/2/2037#, #3/3/2037#, False, Carga(bd, a), Fichero, Background:=False)

        Dim Doc = LeeXHTML(Fichero)
        File.Delete(Fichero)
        ' The heading pins exact text: the first day has two digits, the second has one ("02"
        ' against "3"), and the month is named in Spanish.
        Assert.Equal("Listado de picadas del 02-Marzo-2037 al 3-Marzo-2037", Texto(Doc, "h1"))
        Assert.Equal(Dep.DESCRIPCION, Texto(Doc, "h2"))
        Assert.Equal(a.APELLIDOSNOMBRE & " (NIF " & a.NIF & ")", Texto(Doc, "h3"))
        Assert.Equal("02/03/2037 MAÑANA Lunes", Texto(Doc, "th"))
        ' Worked hours go on a day's closing punch, not its opening one. 08:00–15:00 is 7:00
        ' against 7:00. 08:10–15:20 is 7:10, which leaves a 00:10 balance on the 3rd.
        Assert.Equal({">02/03/2037|08:00|08:00||||||||||",
                      ">02/03/2037|15:00|15:00||07:00|07:00|||||||",
                      ">03/03/2037|08:10|08:10||||||||||",
                      ">03/03/2037|15:20|15:20||07:00|07:10|||00:10||||"}, FilasDatos(Doc))
        ' The totals add the days: 7:00 + 7:00 = 14:00 to work, 7:00 + 7:10 = 14:10 worked and a
        ' 0:10 balance. Totals drop the leading zero that the rows keep.
        Assert.Equal(">|14:00|14:10|0:00|0:00|0:10|0:00|0:00|0:00|0:00", FilaTotales(Doc))

        Dim Per = Listado.ListaDepartamento.Single.LisPersonas.Single
        Assert.Equal(Dep.DESCRIPCION, Listado.ListaDepartamento.Single.NombreDepartamento)
        Assert.Equal(a.APELLIDOSNOMBRE, Per.ApellidosNombre)
        Assert.Equal({"02/03/2037-MAÑANA", "03/03/2037-MAÑANA"}, Per.LisFechasTurnos.Select(Function(x) x.DesFechaTurno))
        ' In the model, HorasTrabajadas is empty on the opening punch and holds the day's figure
        ' on the closing one, matching the XHTML rows.
        Assert.Equal({"", "07:00", "", "07:10"}, Per.LisFechasTurnos.SelectMany(Function(x) x.LisPicadasAsistencias).Select(Function(x) x.HorasTrabajadas))
        Dim t = Per.TotalesPeriodo
        Assert.Equal({"14:00", "14:10", "0:10", "0:00"}, {t.TotalHorasATrabajar, t.TotalHorasTrabajadas, t.TotalSaldo, t.TotalHorasIncumplimiento})
        ' HorasTraPeriodo is kept in ticks rather than text: 14 hours to work over the two days.
        Assert.Equal(TimeSpan.FromHours(14).Ticks, Listado.HorasTraPeriodo)
    End Sub

    <Fact>
    Public Sub Generar_TomaElHorarioConFechasQueCubreElDia()
        Dim bd = Conexion()
        Dim Dep = NuevoDep()
        Dim a = NuevaPersona(bd, Dep)
        ' Comun is the exception row tracked last, the one added with a. Its times are copied so
        ' that the dated row for the 6th differs only in its 13:00 obliged end and its 5 hours to
        ' work.
        Dim Comun = bd.ChangeTracker.Entries(Of EXCEPCIONESHORARIOS).Last.Entity
        ' b's only schedule row ends after the period: 7 hours a day.
        Dim b = NuevaPersona(bd, Dep)
        b.HORARIOSPERSONAS.Single.FECHAFIN = #12/31/2041#
        Pica(b, #3/5/2041#, "08:00", "15:00")
        bd.Add(New EXCEPCIONESHORARIOS With {.IDHORARIO = Comun.IDHORARIO, .IDTURNO = 6, .FECHAINICIO = #3/6/2041#, .FECHAFIN = #3/6/2041#,
            .HABITUALINICIOMAÑANA = Comun.HABITUALINICIOMAÑANA, .POSIBLEINICIOMAÑANA = Comun.POSIBLEINICIOMAÑANA,
            .OBLIGADOINICIOMAÑANA = Comun.OBLIGADOINICIOMAÑANA, .OBLIGADOFINMAÑANA = TimeSpan.FromHours(13),
            .HABITUALFINMAÑANA = Comun.HABITUALFINMAÑANA, .POSIBLEFINMAÑANA = Comun.POSIBLEFINMAÑANA, .HORASTRABAJOMAÑANA = TimeSpan.FromHours(5)})
        Pica(a, #3/5/2041#, "08:00", "15:00")
        Pica(a, #3/6/2041#, "08:00", "15:00")
        bd.SaveChanges()

        bd = Conexion()
        Dim Fichero = Temporal(".xhtml")
        ' The indexes below expect a first and b second in LisPersonas.
        Dim Listado = New GeneraXHTMLPicadasEF(Plantilla(bd, "LISTPICA")).Generar(bd, #3/5/2041#, #3/6/2041#, False, Carga(bd, a, b), Fichero)
        File.Delete(Fichero)

        ' 7 hours on the 5th from the schedule without dates, 5 on the 6th from the dated one.
        Dim t = Listado.ListaDepartamento.Single.LisPersonas(0).TotalesPeriodo
        ' a has 7:00 + 5:00 = 12:00 to work and 7:00 + 7:00 = 14:00 worked, so its balance is
        ' 14:00 − 12:00 = 2:00.
        Assert.Equal({"12:00", "14:00", "2:00"}, {t.TotalHorasATrabajar, t.TotalHorasTrabajadas, t.TotalSaldo})
        t = Listado.ListaDepartamento.Single.LisPersonas(1).TotalesPeriodo
        ' b has 7:00 to work on each day, 14:00 in all, though it punched only on the 5th. So the
        ' dated row for the 6th does not reach b.
        Assert.Equal({"14:00", "7:00"}, {t.TotalHorasATrabajar, t.TotalHorasTrabajadas})
    End Sub

    <Fact>
    Public Sub Generar_SemanaConRetrasoAusenciaFestivoPicadaSueltaYPermiso()
        Dim bd = Conexion()
        Dim a = NuevaPersona(bd, NuevoDep())
        bd.Add(New FIESTAS With {.FECHA = #3/3/2038#})
        ' Monday starts at 09:20 against the obliged 09:00, which gives −00:20 of noncompliance.
        ' 09:20–15:00 is 5:40 worked, so the balance is 5:40 − 7:00 = −01:20.
        Pica(a, #3/1/2038#, "09:20", "15:00")
        ' A single punch marks Thursday FALTA PICADAS and counts no hours, so its balance is
        ' −07:00.
        Pica(a, #3/4/2038#, "08:00")
        ' The leave counts its 7:00 as worked, which leaves Friday with no balance.
        Ausencia(a, NuevaIncidencia(bd, "PERMISO PRUEBA"), #3/5/2038#, #3/5/2038#, 3)
        bd.SaveChanges()

        bd = Conexion()
        Dim Fichero = Temporal(".xhtml")
        Dim Listado = New GeneraXHTMLPicadasEF(Plantilla(bd, "LISTPICA")).Generar(bd, #3/1/2038#, #3/7/2038#, False, Carga(bd, a), Fichero)

        ' Monday late by 20 minutes, Tuesday absent, Wednesday a holiday, Thursday a lone punch,
        ' Friday a leave; the holiday and the weekend have no rows.
        Dim Doc = LeeXHTML(Fichero)
        File.Delete(Fichero)
        ' The text before '>' is the row's class, and "rojo" marks the absence and the lone punch.
        ' Absent Tuesday owes −07:00 of balance and −05:00 of noncompliance, the whole obliged
        ' 09:00–14:00.
        Assert.Equal({">01/03/2038|09:20|09:20|||||||-00:20|||",
                      ">01/03/2038|15:00|15:00||07:00|05:40|||-01:20||||",
                      "rojo>02/03/2038|||AUSENTE|07:00||||-07:00|-05:00|||",
                      "rojo>04/03/2038|08:00|08:00|FALTA PICADAS|07:00||||-07:00||||",
                      ">05/03/2038|||PERMISO PRUEBA|07:00|07:00|||||||"}, FilasDatos(Doc))
        ' Four working days × 7:00 = 28:00 to work, and 5:40 + 7:00 = 12:40 worked. The balance is
        ' −1:20 − 7:00 − 7:00 = −15:20 and the noncompliance −0:20 − 5:00 = −5:20. The totals row
        ' is red as well.
        Assert.Equal("rojo>|28:00|12:40|0:00|0:00|-15:20|-5:20|0:00|0:00|0:00", FilaTotales(Doc))

        Dim Per = Listado.ListaDepartamento.Single.LisPersonas.Single
        ' Groups without rows, such as the holiday and the weekend, have LisPicadasAsistencias set
        ' to Nothing, so they are filtered out before flattening.
        Dim Filas = Per.LisFechasTurnos.Where(Function(x) x.LisPicadasAsistencias IsNot Nothing).SelectMany(Function(x) x.LisPicadasAsistencias)
        ' In the model the absence's incidence carries its date ("AUSENTE EL: 02/03/2038"), while
        ' the XHTML shows only "AUSENTE". The colour is either " " or "ROJO".
        Assert.Equal({" ||-00:20", " ||", "ROJO|AUSENTE EL: 02/03/2038|-05:00", "ROJO|FALTA PICADAS|", " |PERMISO PRUEBA|"},
                     Filas.Select(Function(x) x.Color & "|" & x.Incidencia & "|" & x.HorasIncumplimiento))
        Assert.Equal({"28:00", "12:40", "-15:20", "-5:20"}, {Per.TotalesPeriodo.TotalHorasATrabajar, Per.TotalesPeriodo.TotalHorasTrabajadas,
                                                         Per.TotalesPeriodo.TotalSaldo, Per.TotalesPeriodo.TotalHorasIncumplimiento})
    End Sub

    <Fact>
    Public Sub Generar_SinPersonasRehusaSinEnviarCorreo()
        Dim bd = Conexion()
        ' The count is taken before the call, to show that refusing an empty list queues no
        ' e-mail.
        Dim Correos = bd.CORREOS.Count
        Dim Fichero = Temporal(".xhtml")
        ' With nobody to list, Generar throws before the file is written.
        Dim e = Assert.Throws(Of Exception)(Function() New GeneraXHTMLPicadasEF(Plantilla(bd, "LISTPICA")).Generar(bd, #3/1/2038#, #3/7/2038#, False, New List(Of PERSONAS), Fichero))
        Assert.Equal("Antes debe seleccionar una persona", e.Message)
        Assert.False(File.Exists(Fichero))
        Assert.Equal(Correos, Conexion().CORREOS.Count)
    End Sub

    <Fact>
    Public Sub Generar_PlantillaSinUnBloqueRehusaNombrandoloYEnviaCorreo()
        Dim bd = Conexion()
        Dim a = NuevaPersona(bd, NuevoDep())
        Pica(a, #3/5/2041#, "08:00", "15:00")
        bd.SaveChanges()

        bd = Conexion()
        Dim Texto = Text.Encoding.UTF8.GetString(Plantilla(bd, "LISTPICA").FICHEROS.FICHERO)
        ' Everything from the DATOSTOT start marker up to, but not including, </body> is cut: the
        ' block, its end marker and whatever follows it in the body.
        Texto = Texto.Remove(Texto.IndexOf("<!--BLOQUE DATOSTOT-->"), Texto.IndexOf("</body>") - Texto.IndexOf("<!--BLOQUE DATOSTOT-->"))
        Dim SinTotales As New PLANTILLAS With {.FICHEROS = New FICHEROS With {.FICHERO = Text.Encoding.UTF8.GetBytes(Texto)}}
        Dim Correos = Conexion().CORREOS.Count
        ' Unlike the empty list, this refusal queues one e-mail, which is counted through a
        ' separate Conexion.
        Dim e = Assert.Throws(Of Exception)(Function() New GeneraXHTMLPicadasEF(SinTotales).Generar(bd, #3/5/2041#, #3/5/2041#, False, Carga(bd, a), Temporal(".xhtml")))
        Assert.Contains("DATOSTOT", e.Message)
        Assert.Equal(Correos + 1, Conexion().CORREOS.Count)
    End Sub

    <Fact>
    Public Sub Generar_ActualizoMesGuardaHORASMESYElSuperavitYRehusaRepetirlo()
        Dim bd = Conexion()
        Dim Dep = NuevoDep()
        Dim a = NuevaPersona(bd, Dep, FactorPersonal:=True), b = NuevaPersona(bd, Dep)
        ' 07:10 counts from 07:30 and 15:45 up to 15:30: 8 hours against 7.
        Pica(a, #3/7/2039#, "07:10", "15:45")
        Pica(a, #3/8/2039#, "08:00", "15:00")
        Pica(b, #3/7/2039#, "08:00", "15:00")
        bd.SaveChanges()

        bd = Conexion()
        Dim Fichero = Temporal(".xhtml")
        ' Passing True as the fourth argument stores the month's hours. The listing itself is not
        ' used here.
        Call New GeneraXHTMLPicadasEF(Plantilla(bd, "LISTPICA")).Generar(bd, #3/7/2039#, #3/8/2039#, True, Carga(bd, a), Fichero)

        bd = Conexion()
        Dim p = Carga(bd, a).Single
        Dim m = p.HORASMES.Single
        ' The usual working day gives 7:00 + 7:00 = 14:00. a worked 8:00 + 7:00 = 15:00, so the
        ' balance is 1:00. The out-of-hours, course and recoverable fields stay at zero.
        Assert.Equal("07/03/2039|08/03/2039|14:00:00|15:00:00|01:00:00|00:00:00|00:00:00|00:00:00",
                     String.Join("|", m.FECHAINICIO.ToString("dd/MM/yyyy"), m.FECHAFIN.ToString("dd/MM/yyyy"), m.HORASJORNADAHABITUAL, m.HORASTRABAJADASJORNADAHABITUAL,
                                 m.SALDOJORNADAHABITUAL, m.HORASTRABAJADASFUERAJORNADAHABITUALEXTX1, m.HORASCURSOS, m.SALDOHORASRECUPERABLES))
        Dim x = p.HORASEXTRAS.Single
        ' The 1:00 surplus becomes one HORASEXTRAS row dated the day after the period, with factor
        ' 1. "Marzo" is the Spanish name that MesCastellano gives for March.
        Assert.Equal("09/03/2039|01:00:00|1|Superávit mes de Marzo", String.Join("|", x.FECHA.ToString("dd/MM/yyyy"), x.HORASASUMAR, x.FACTOR, x.DESCRIPCION))

        ' Again over the same dates, b first: refused, a support e-mail queued and nothing more
        ' stored, not even b's month.
        Dim Correos = bd.CORREOS.Count
        ' b comes first in the list, yet the check on a refuses the whole call. Below, b is
        ' asserted to have no month stored.
        Dim e = Assert.Throws(Of Exception)(Function() New GeneraXHTMLPicadasEF(Plantilla(bd, "LISTPICA")).Generar(bd, #3/7/2039#, #3/8/2039#, True, Carga(bd, b, a), Fichero))
        File.Delete(Fichero)
        ' The message is asserted literally, spacing included.
        Assert.Equal("Existe Horas Mes de " & a.APELLIDOSNOMBRE & "para las fechas elegidas, Elimine el registro Antes", e.Message)
        bd = Conexion()
        Assert.Equal(Correos + 1, bd.CORREOS.Count)
        ' The newest e-mail is the one with the highest IDCORREO.
        Dim Correo = bd.CORREOS.OrderBy(Function(c) c.IDCORREO).Last
        Assert.Equal("Mensaje Automático. Error en En GeneraXHTMLPicadasEF", Correo.ASUNTO)
        Assert.Contains(e.Message, Correo.CUERPO)
        Assert.Single(Carga(bd, a).Single.HORASMES)
        Assert.Single(Carga(bd, a).Single.HORASEXTRAS)
        Assert.Empty(Carga(bd, b).Single.HORASMES)
    End Sub

    <Fact>
    Public Sub Generar_AusenciaSinPicadasDeMañanaVaEnElGrupoDeSuFecha()
        Dim bd = Conexion()
        Dim a = NuevaPersona(bd, NuevoDep())
        Pica(a, #3/3/2042#, "08:00", "15:00")
        Pica(a, #3/4/2042#, "16:00", "18:00")
        Ausencia(a, NuevaIncidencia(bd, "PERMISO TARDE"), #3/4/2042#, #3/4/2042#, 3)
        bd.SaveChanges()

        bd = Conexion()
        Dim Fichero = Temporal(".xhtml")
        Dim Listado = New GeneraXHTMLPicadasEF(Plantilla(bd, "LISTPICA")).Generar(bd, #3/3/2042#, #3/4/2042#, False, Carga(bd, a), Fichero)
        File.Delete(Fichero)

        Dim Grupos = Listado.ListaDepartamento.Single.LisPersonas.Single.LisFechasTurnos.Where(Function(x) x.LisPicadasAsistencias IsNot Nothing)
        ' The 4th has no morning punches, so it gets an AUSENTE group. Its afternoon punches form
        ' a second MAÑANA group with empty incidences, and the leave's group is labelled with the
        ' bare date.
        Assert.Equal({"03/03/2042-MAÑANA:|", "04/03/2042-MAÑANA:AUSENTE EL: 04/03/2042", "04/03/2042-MAÑANA:|", "04/03/2042:PERMISO TARDE"},
                     Grupos.Select(Function(g) g.DesFechaTurno & ":" & String.Join("|", g.LisPicadasAsistencias.Select(Function(x) x.Incidencia))))
        ' xUnit's StartsWith takes the expected start first, so this checks that each group's
        ' label begins with its row's Fecha. In other words, every row sits under a group of its
        ' own date.
        Assert.All(Grupos, Sub(g) Assert.All(g.LisPicadasAsistencias, Sub(x) Assert.StartsWith(x.Fecha, g.DesFechaTurno)))
    End Sub

    <Fact>
    Public Sub Generar_PersonaDeBajaAntesDelPeriodoNoSeListaNiSeSuma()
        Dim bd = Conexion()
        Dim Dep = NuevoDep()
        Dim a = NuevaPersona(bd, Dep), b = NuevaPersona(bd, Dep)
        ' b's leaving date falls before the period.
        b.FECHABAJA = #2/1/2042#
        Pica(a, #3/3/2042#, "08:00", "15:00")
        Pica(b, #3/3/2042#, "08:00", "16:00")
        bd.SaveChanges()

        bd = Conexion()
        Dim Fichero = Temporal(".xhtml")
        Dim Listado = New GeneraXHTMLPicadasEF(Plantilla(bd, "LISTPICA")).Generar(bd, #3/3/2042#, #3/3/2042#, False, Carga(bd, a, b), Fichero)
        Dim Doc = LeeXHTML(Fichero)
        File.Delete(Fichero)

        ' Only a's two punches appear; b's 08:00–16:00 is left out.
        Assert.Equal({">03/03/2042|08:00|08:00||||||||||", ">03/03/2042|15:00|15:00||07:00|07:00|||||||"}, FilasDatos(Doc))
        Dim Per = Listado.ListaDepartamento.Single.LisPersonas.Single
        Assert.Equal(a.APELLIDOSNOMBRE, Per.ApellidosNombre)
        ' 7:00 to work against 7:00 worked, so b's day adds nothing to the totals.
        Assert.Equal({"7:00", "7:00", "0:00"}, {Per.TotalesPeriodo.TotalHorasATrabajar, Per.TotalesPeriodo.TotalHorasTrabajadas, Per.TotalesPeriodo.TotalSaldo})
    End Sub

    <Fact>
    Public Sub Generar_AusenciasSinPicadasRecuperablesTurnoDeTardeEIgnoradas()
        Dim bd = Conexion()
        Dim Dep = NuevoDep()
        Dim a = NuevaPersona(bd, Dep), b = NuevaPersona(bd, Dep, Turno:=7)
        ' a: 2:30 and 1:15 to recover and a leave on the first day; b, on the afternoon turn of 5
        ' hours: a leave and an incidence of the IGNORAR type.
        Dim Falta = NuevaIncidencia(bd, "FALTA PRUEBA", Clase:=2), Permiso = NuevaIncidencia(bd, "PERMISO PRUEBA")
        ' The FALTA rows carry negative morning hours in ticks, and these show as recoverable
        ' hours. Over the two days that is −2:30 − 1:15 = −3:45.
        Ausencia(a, Falta, #3/3/2043#, #3/3/2043#, 3).HORASTRABAJADASMAÑANA_D = -New TimeSpan(2, 30, 0).Ticks
        Ausencia(a, Permiso, #3/3/2043#, #3/3/2043#, 3)
        Ausencia(a, Falta, #3/4/2043#, #3/4/2043#, 3).HORASTRABAJADASMAÑANA_D = -New TimeSpan(1, 15, 0).Ticks
        Ausencia(b, Permiso, #3/3/2043#, #3/3/2043#, 3)
        ' The Tipo 5 incidence gives b no row and adds no hours to work.
        Ausencia(b, NuevaIncidencia(bd, "IGNORADA PRUEBA", Tipo:=5), #3/4/2043#, #3/4/2043#, 3)
        bd.SaveChanges()

        bd = Conexion()
        Dim Fichero = Temporal(".xhtml")
        Dim Listado = New GeneraXHTMLPicadasEF(Plantilla(bd, "LISTPICA")).Generar(bd, #3/3/2043#, #3/4/2043#, False, Carga(bd, a, b), Fichero)
        File.Delete(Fichero)

        Dim Pers = Listado.ListaDepartamento.Single.LisPersonas
        Dim Filas = Function(p As PersonaCH) p.LisFechasTurnos.Where(Function(x) x.LisPicadasAsistencias IsNot Nothing).SelectMany(Function(x) x.LisPicadasAsistencias)
        Assert.Equal({"03/03/2043|FALTA PRUEBA|-02:30", "03/03/2043|PERMISO PRUEBA|", "04/03/2043|FALTA PRUEBA|-01:15"},
                     Filas(Pers(0)).Select(Function(x) x.Fecha & "|" & x.Incidencia & "|" & x.HorasRecuperables))
        Assert.Equal("-3:45", Pers(0).TotalesPeriodo.TotalHorasRecuperables)
        ' b's leave on the afternoon turn shows 05:00 to work. The ignored 4th adds nothing, so
        ' the total stays at 5:00.
        Assert.Equal({"03/03/2043|PERMISO PRUEBA|05:00"}, Filas(Pers(1)).Select(Function(x) x.Fecha & "|" & x.Incidencia & "|" & x.HorasATrabajar))
        Assert.Equal("5:00", Pers(1).TotalesPeriodo.TotalHorasATrabajar)
    End Sub

    <Fact>
    Public Sub Generar_HorasExtraEnFestivoYPorTramos()
        Dim bd = Conexion()
        Dim Dep = NuevoDep()
        ' a is absent on Friday and works a Saturday at factor 1.5, to compensate; b stays from 20:30 to 21:30 with
        ' brackets 17:00-20:00 at 1.5 and 20:00-23:00 at 2.
        Dim a = NuevaPersona(bd, Dep), b = NuevaPersona(bd, Dep)
        ' Only a gets the FACTORVIESABDOM of 1.5 and HORAEXTRACOMPENSAMES.
        a.HORARIOSPERSONAS.Single.FACTORVIESABDOM = 1.5D
        a.HORARIOSPERSONAS.Single.HORAEXTRACOMPENSAMES = True
        ' The exception row tracked last, the one added with b, gets both brackets.
        Dim h = bd.ChangeTracker.Entries(Of EXCEPCIONESHORARIOS).Last.Entity
        h.TRAMO1INICIO = TimeSpan.FromHours(17) : h.TRAMO1FIN = TimeSpan.FromHours(20) : h.TRAMO1FACTOR = 1.5D
        h.TRAMO2INICIO = TimeSpan.FromHours(20) : h.TRAMO2FIN = TimeSpan.FromHours(23) : h.TRAMO2FACTOR = 2D
        Dim Extra = NuevaIncidencia(bd, "PICADA HORA EXTRA")
        Pica(a, #3/7/2043#, "08:00", "13:00")
        Pica(b, #3/6/2043#, "08:00", "15:00")
        bd.SaveChanges()
        ' The extra punches are added after the first save, on b's tracked PICADAS.
        b.PICADAS.Add(New PICADAS With {.HORA = #3/6/2043 20:30#, .IDINCIDENCIA = Extra.IDINCIDENCIA})
        b.PICADAS.Add(New PICADAS With {.HORA = #3/6/2043 21:30#, .IDINCIDENCIA = Extra.IDINCIDENCIA})
        bd.SaveChanges()

        bd = Conexion()
        Dim Fichero = Temporal(".xhtml")
        Dim Listado = New GeneraXHTMLPicadasEF(Plantilla(bd, "LISTPICA")).Generar(bd, #3/6/2043#, #3/7/2043#, False, Carga(bd, a, b), Fichero)
        File.Delete(Fichero)

        Dim Pers = Listado.ListaDepartamento.Single.LisPersonas
        ' a works 5:00 on the 7th; × 1.5 that is 7:30 to compensate. Against the 7:00 missed on
        ' the 6th, this leaves a 0:30 balance, and nothing is stored.
        Assert.Equal({"7:30", "0:00", "0:30"}, {Pers(0).TotalesPeriodo.TotalHorasExtraACompensar, Pers(0).TotalesPeriodo.TotalHorasExtraAguardar, Pers(0).TotalesPeriodo.TotalSaldo})
        ' b has no compensation set, so its extra stay goes to storing, 3:00, with nothing to
        ' compensate.
        Assert.Equal({"0:00", "3:00"}, {Pers(1).TotalesPeriodo.TotalHorasExtraACompensar, Pers(1).TotalesPeriodo.TotalHorasExtraAguardar})
    End Sub

    <Fact>
    Public Sub Generar_IncumplimientoListaSoloALosQueDebenHoras()
        Dim bd = Conexion()
        Dim Dep = NuevoDep()
        Dim a = NuevaPersona(bd, Dep), b = NuevaPersona(bd, Dep), c = NuevaPersona(bd, Dep)
        ' a is 1:20 late on the 5th, b meets the schedule on both days, and c punches only on the
        ' 5th.
        Pica(a, #3/5/2040#, "10:20", "15:00")
        Pica(a, #3/6/2040#, "08:00", "15:00")
        Pica(b, #3/5/2040#, "08:00", "15:00")
        Pica(b, #3/6/2040#, "08:00", "15:00")
        Pica(c, #3/5/2040#, "08:00", "15:00")
        bd.SaveChanges()

        bd = Conexion()
        Dim Fichero = Temporal(".xls")
        ' With Incumplimiento:=True the output is an .xls workbook, read back below with NPOI's
        ' HSSFWorkbook.
        Dim Listado = New GeneraXHTMLPicadasEF(Plantilla(bd, "LISTPICA")).Generar(bd, #3/5/2040#, #3/6/2040#, False, Carga(bd, a, b, c), Fichero, Incumplimiento:=True)
        ' The model still holds per-row figures: a's first row owes −01:20.
        Assert.Equal("-01:20", Listado.ListaDepartamento.Single.LisPersonas(0).LisFechasTurnos(0).LisPicadasAsistencias(0).HorasIncumplimiento)

        Dim h = New HSSFWorkbook(New MemoryStream(File.ReadAllBytes(Fichero))).GetSheetAt(0)
        File.Delete(Fichero)
        ' The sheet name is asserted with a trailing space.
        Assert.Equal("INCUMPLIMIENTO ", h.SheetName)
        Assert.Equal("INCUMPLIMIENTO DEL 05/03/2040 AL 06/03/2040", Valor(h, 0, 2))
        ' a owes −1:20 and c owes −5:00 for the unpunched 6th. b owes nothing and is left out, so
        ' row 7 is empty.
        Assert.Equal({a.APELLIDOSNOMBRE, "-1:20", c.APELLIDOSNOMBRE, "-5:00", ""},
                     {Valor(h, 5, 0), Valor(h, 5, 1), Valor(h, 6, 0), Valor(h, 6, 1), Valor(h, 7, 0)})
    End Sub

End Class
