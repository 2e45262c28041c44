''' <summary>
''' The jobs of ListadosParlamento: extra hours and days, the attendance summary, the absences and
''' their PDF, and the support e-mail.
''' </summary>
Public Class PruebasListados

    <Fact>
    Public Sub ObtieneHorasExtras_SumaElPeriodoYElTotalConMasDe24HorasYNegativas()
        Dim bd = Conexion()
        Dim Dep = NuevoDep()
        Dim a = NuevaPersona(bd, Dep), b = NuevaPersona(bd, Dep)
        ' Of a's four entries only the first two fall inside March: 20:00 + 06:30 = 26:30 for the
        ' period, while all four give 20:00 + 06:30 + 01:00 + 02:00 = 29:30. Sums past 24 hours
        ' stay as hours and are not folded into days.
        Extra(a, #3/1/2031#, TimeSpan.FromHours(20))
        Extra(a, #3/31/2031#, New TimeSpan(6, 30, 0))
        Extra(a, #2/28/2031#, TimeSpan.FromHours(1))
        Extra(a, #4/1/2031#, TimeSpan.FromHours(2))
        ' A negative duration as b's only entry, so b's period and total are both -01:30, with the
        ' sign before the hours.
        Extra(b, #3/10/2031#, New TimeSpan(-1, -30, 0))
        bd.SaveChanges()

        ' A fresh context reads the saved rows. ObtieneHorasExtras writes its results into these
        ' PERSONAS objects, which is why the asserts read them back from lp.
        Dim lp = Carga(Conexion(), a, b)
        Dim Filas = ListadosParlamento.ListadosParlamento.ObtieneHorasExtras(lp, #3/1/2031#, #3/31/2031#)

        Assert.Equal("26:30", lp(0).LibreAlfabetico1)
        Assert.Equal("29:30", lp(0).LibreAlfabetico2)
        Assert.Equal("-01:30", lp(1).LibreAlfabetico1)
        Assert.Equal("-01:30", lp(1).LibreAlfabetico2)
        ' Rows come from both people but only from inside the period, both limit days included;
        ' 2/28 and 4/1 are dropped.
        Assert.Equal({#3/1/2031#, #3/10/2031#, #3/31/2031#}, Filas.Select(Function(x) x.FECHA).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub ObtieneDiasExtras_SumaLosDiasDelPeriodo()
        Dim bd = Conexion()
        Dim Dep = NuevoDep()
        Dim a = NuevaPersona(bd, Dep), b = NuevaPersona(bd, Dep)
        ' Two of the three entries fall in March (2 + 1 = 3 days); the April one is outside the
        ' period and must not be counted.
        a.DIASACOMPENSARPERSONAS.Add(New DIASACOMPENSARPERSONAS With {.FECHA = #3/5/2032#, .NUMERODIAS = 2})
        a.DIASACOMPENSARPERSONAS.Add(New DIASACOMPENSARPERSONAS With {.FECHA = #3/31/2032#, .NUMERODIAS = 1})
        a.DIASACOMPENSARPERSONAS.Add(New DIASACOMPENSARPERSONAS With {.FECHA = #4/1/2032#, .NUMERODIAS = 5})
        bd.SaveChanges()

        Dim lp = Carga(Conexion(), a, b)
        Dim Filas = ListadosParlamento.ListadosParlamento.ObtieneDiasExtras(lp, #3/1/2032#, #3/31/2032#)

        Assert.Equal("3", lp(0).LibreAlfabetico7)
        ' A person with no entries gets "0", not an empty field.
        Assert.Equal("0", lp(1).LibreAlfabetico7)
        Assert.Equal({2, 1}, Filas.OrderBy(Function(x) x.FECHA).Select(Function(x) x.NUMERODIAS.Value))
    End Sub

    <Fact>
    Public Sub ExcelResumenAsistencia_CalendarioPorDepartamentoYPersona()
        Dim bd = Conexion()
        Dim Dep1 = NuevoDep(), Dep2 = NuevoDep()
        Dim a = NuevaPersona(bd, Dep1), b = NuevaPersona(bd, Dep2)
        ' A one-day absence whose only state is 3, which reads as ACEPTADA in the listings, so a's
        ' day count below is 1.
        Ausencia(a, NuevaIncidencia(bd, "VACACIONES"), #3/8/2033#, #3/8/2033#, 3)
        bd.SaveChanges()

        bd = Conexion()
        ' The period begins on a Monday, so the weekday letters start at L and the day numbers run
        ' 7 to 13.
        Dim Libro As New XSSFWorkbook(New MemoryStream(ListadosParlamento.ListadosParlamento.ExcelResumenAsistencia(bd, Carga(bd, a, b), #3/7/2033#, #3/13/2033#)))
        Dim h = Libro.GetSheetAt(0)

        Assert.Equal("Marzo 2033", Valor(h, 8, 2))
        ' Header row for each department: its description, "Días", then one weekday letter per day
        ' of the period.
        Assert.Equal({Dep1.DESCRIPCION, "Días", "L", "M", "X", "J", "V", "S", "D"}, Enumerable.Range(0, 9).Select(Function(c) Valor(h, 9, c)))
        Assert.Equal({a.APELLIDOSNOMBRE, "1", "7", "8", "9", "10", "11", "12", "13"}, Enumerable.Range(0, 9).Select(Function(c) Valor(h, 10, c)))
        ' The second department repeats the header under the first one's people.
        Assert.Equal("Marzo 2033", Valor(h, 11, 2))
        Assert.Equal({Dep2.DESCRIPCION, "Días", "L"}, Enumerable.Range(0, 3).Select(Function(c) Valor(h, 12, c)))
        ' b has no absences, so its count is "0" while its calendar cells are still written.
        Assert.Equal({b.APELLIDOSNOMBRE, "0", "7"}, Enumerable.Range(0, 3).Select(Function(c) Valor(h, 13, c)))
    End Sub

    <Fact>
    Public Sub ExcelResumenAsistencia_ColoresPorClaseYEstadoFestivosEnRojoYDiasContados()
        Dim bd = Conexion()
        Dim Dep = NuevoDep()
        Dim a = NuevaPersona(bd, Dep), b = NuevaPersona(bd, Dep)
        ' 3/9/2034 is a holiday. The week 3/6 to 3/12 is Monday to Sunday, so the last two columns
        ' are a weekend.
        bd.Add(New FIESTAS With {.FECHA = #3/9/2034#})
        Ausencia(a, NuevaIncidencia(bd, "VACACIONES ANUALES"), #3/6/2034#, #3/6/2034#, 1, 3)
        Ausencia(a, NuevaIncidencia(bd, "COMPENSACION HORAS"), #3/7/2034#, #3/7/2034#, 1)
        Ausencia(a, NuevaIncidencia(bd, "CONCILIACION FAMILIAR"), #3/8/2034#, #3/8/2034#, 1, 2)
        ' An accepted absence on the holiday is still drawn red and is not counted.
        Ausencia(a, NuevaIncidencia(bd, "ASUNTOS PARTICULARES"), #3/9/2034#, #3/9/2034#, 3)
        ' Three days of illness, but only 3/10 is a weekday; 3/11 and 3/12 fall on the weekend and
        ' show red.
        Ausencia(a, NuevaIncidencia(bd, "ENFERMEDAD"), #3/10/2034#, #3/12/2034#, 3)
        Ausencia(b, NuevaIncidencia(bd, "ASUNTOS PARTICULARES"), #3/6/2034#, #3/6/2034#, 3)
        ' States 1 then 4 leave the day with no fill.
        Ausencia(b, NuevaIncidencia(bd, "VACACIONES"), #3/7/2034#, #3/7/2034#, 1, 4)
        ' Same description but type 5, accepted, and it also shows no fill.
        Ausencia(b, NuevaIncidencia(bd, "VACACIONES", Tipo:=5), #3/8/2034#, #3/8/2034#, 3)
        Ausencia(b, NuevaIncidencia(bd, "PERMISO MATERNIDAD"), #3/10/2034#, #3/10/2034#, 1)
        bd.SaveChanges()

        bd = Conexion()
        Dim h = New XSSFWorkbook(New MemoryStream(ListadosParlamento.ListadosParlamento.ExcelResumenAsistencia(bd, Carga(bd, a, b), #3/6/2034#, #3/12/2034#))).GetSheetAt(0)

        Dim Rojo = "SolidForeground FF0000"
        ' Row of a: accepted VACACIONES is solid yellow. A proposal (state 1) uses thin forward
        ' diagonals, and visto bueno (state 2) uses thin vertical bands, each in its own class
        ' colour.
        Assert.Equal({"SolidForeground FFFF00", "ThinForwardDiagonals 92D050", "ThinVerticalBands FFC000", Rojo, "SolidForeground 808080", Rojo, Rojo},
                     Enumerable.Range(2, 7).Select(Function(c) Relleno(h, 10, c)))
        Assert.Equal({"SolidForeground 00B0F0", "NoFill", "NoFill", Rojo, "ThinForwardDiagonals 00B0F0", Rojo, Rojo},
                     Enumerable.Range(2, 7).Select(Function(c) Relleno(h, 11, c)))
        ' Count of a: only the four non-red days with a fill (3/6, 3/7, 3/8 and 3/10). For b the
        ' two such days are 3/6 and 3/10, giving 2.
        Assert.Equal("4", Valor(h, 10, 1))
        Assert.Equal("2", Valor(h, 11, 1))
    End Sub

    <Fact>
    Public Sub ObtienePDF_ImprimeTituloParametrosYAusencias()
        Dim bd = Conexion()
        Dim a = NuevaPersona(bd, NuevoDep())
        Ausencia(a, NuevaIncidencia(bd, "VACACIONES PDF"), #3/5/2035#, #3/6/2035#, 3)
        bd.SaveChanges()

        bd = Conexion()
        Dim Lista = ListadosParlamento.ListadosParlamento.ObtieneListAsisPer(bd, Carga(bd, a), #3/1/2035#, #3/31/2035#)
        ' NoExiste matches no parameter of the layout, and Fecha is not given.
        Dim Parametros As New Hashtable From {{"Periodo", "2035-03-01 a 2035-03-31"}, {"NoExiste", "x"}}
        Dim Pdf = ListadosParlamento.ListadosParlamento.ObtienePDF(Plantilla(bd, "LISTASIS"), Lista, Parametros).ToArray

        ' The stream must start with the PDF header bytes before any text is pulled out of it.
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(Pdf, 0, 4))
        Dim Fichero = Temporal(".pdf")
        File.WriteAllBytes(Fichero, Pdf)
        ' The "-" argument makes pdftotext write to standard output, so the tool must be on the
        ' PATH. UTF-8 is set so that accented names come back intact.
        Dim Inicio As New Diagnostics.ProcessStartInfo("pdftotext", Fichero & " -") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Dim Salida As String
        Using Proceso = Diagnostics.Process.Start(Inicio)
            ' Output is read to its end before waiting, so a full pipe cannot stall the child
            ' process.
            Salida = Proceso.StandardOutput.ReadToEnd
            Proceso.WaitForExit()
        End Using
        File.Delete(Fichero)
        ' Trimming removes the CR and the indentation of nested values, so the lines can be
        ' compared as plain "Name: value" text.
        Dim Lineas = Salida.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim).ToList
        Assert.Equal("LISTADO DE AUSENCIAS", Lineas(0))
        Assert.Contains("Periodo: 2035-03-01 a 2035-03-31", Lineas)
        ' Properties of nested items are printed by name through reflection, so these labels are
        ' the property names of the list's classes.
        Assert.Contains("ApellidosNombre: " & a.APELLIDOSNOMBRE, Lineas)
        Assert.Contains("DesAsistencia: VACACIONES PDF", Lineas)
        ' "Fecha" is hidden and the unknown parameter is skipped.
        Assert.DoesNotContain(Lineas, Function(x) x.StartsWith("Fecha:") OrElse x.StartsWith("NoExiste"))
    End Sub

    <Fact>
    Public Sub ObtieneListAsisPer_AusenciasDelPeriodoOrdenadasConSusDatos()
        Dim bd = Conexion()
        Dim Dep = NuevoDep()
        Dim a = NuevaPersona(bd, Dep), b = NuevaPersona(bd, Dep)
        Dim Inc = NuevaIncidencia(bd, "VACACIONES ANUALES")
        ' Added first but dated later, to show the listing is sorted by start date.
        Ausencia(a, Inc, #3/10/2036#, #3/12/2036#, 3)
        Dim y = Ausencia(a, Inc, #3/2/2036#, #3/3/2036#, 1, 3)
        y.HORASTRABAJADASMAÑANA_D = New TimeSpan(7, 30, 0).Ticks
        ' The CR and LF each become one space, giving "uno  dos" with two spaces.
        y.OBSERVACIONES = "uno" & vbCrLf & "dos"
        y.EXPEDIENTEECO = "E1"
        ' This absence starts before the period and the next one ends after it; neither is listed,
        ' though both overlap March.
        Ausencia(a, Inc, #2/27/2036#, #3/2/2036#, 3)
        Ausencia(a, Inc, #3/30/2036#, #4/1/2036#, 3)
        bd.SaveChanges()

        bd = Conexion()
        Dim Lista = ListadosParlamento.ListadosParlamento.ObtieneListAsisPer(bd, Carga(bd, a, b), #3/1/2036#, #3/31/2036#)

        ' b has no absences in the period and does not appear at all, so Single holds.
        Assert.Equal(a.APELLIDOSNOMBRE, Lista.ListaPersonas.Single.ApellidosNombre)
        Dim Asis = Lista.ListaPersonas.Single.LisAsistencias
        Assert.Equal({#3/2/2036#, #3/10/2036#}, Asis.Select(Function(x) x.FechaInicio))
        Dim s = Asis(0)
        Assert.Equal({"VACACIONES ANUALES", "03/03/2036", "2", "07:30", "00:00", "uno  dos", "E1", "ACEPTADA"},
                     {s.DesAsistencia, s.FechaFin.ToString("dd/MM/yyyy"), s.Ndias.ToString, s.HorasTraManana, s.HorasTraTarde, s.Observaciones, s.ExpedienteECO, s.Estado})
    End Sub

    <Fact>
    Public Sub ObtieneListAsisPer_UltimoEstadoSinEnviadaPeticionYDescripcionWeb()
        Dim bd = Conexion()
        Dim a = NuevaPersona(bd, NuevoDep())
        Dim Web = NuevaIncidencia(bd, "VACACIONES", "Vacaciones ""web""")
        ' A description made only of spaces counts as absent, so the listing falls back to
        ' DESCRIPCION. Double quotes come out as single quotes.
        Dim SinWeb = NuevaIncidencia(bd, "Baja ""médica""", "  ")
        ' With states 1, 2 and 4 the result is VISTO BUENO, and with 4 alone it is empty. State 4
        ' is never the one reported.
        Ausencia(a, Web, #3/2/2036#, #3/2/2036#, 1, 2, 4)
        Ausencia(a, SinWeb, #3/3/2036#, #3/3/2036#, 4)
        ' The newest state by its time, not the last one added.
        Ausencia(a, SinWeb, #3/4/2036#, #3/4/2036#, 1).ESTADOSASISTENCIA.Add(New ESTADOSASISTENCIA With {.IDESTADO = 3, .FECHAHORA = #1/1/2036#})
        bd.SaveChanges()

        bd = Conexion()
        Dim Asis = ListadosParlamento.ListadosParlamento.ObtieneListAsisPer(bd, Carga(bd, a), #3/1/2036#, #3/31/2036#).ListaPersonas.Single.LisAsistencias

        Assert.Equal({"Vacaciones 'web'", "Baja 'médica'", "Baja 'médica'"}, Asis.Select(Function(x) x.DesAsistencia))
        ' The third absence has state 1 stamped twenty days before its date, plus a later-added
        ' state 3 dated earlier still. By time, state 1 is the newest, so it reads PROPUESTA.
        Assert.Equal({"VISTO BUENO", "", "PROPUESTA"}, Asis.Select(Function(x) x.Estado))
    End Sub

    <Fact>
    Public Sub ObtieneListAsisPer_ErrorGuardadoConAñadeLogRest()
        Dim bd = Conexion()
        Dim a = NuevaPersona(bd, NuevoDep())
        ' An incidence with no description makes the listing throw.
        Ausencia(a, NuevaIncidencia(bd, Nothing), #3/2/2036#, #3/2/2036#, 3)
        bd.SaveChanges()
        ' The highest log id before the call, read through its own context. Single further down
        ' then needs exactly one new row, which the assembly-wide ban on parallel tests makes
        ' possible.
        Dim Antes = Conexion().Set(Of RegistroActividadRest)().OrderByDescending(Function(x) x.IdRegistro).Select(Function(x) x.IdRegistro).FirstOrDefault

        bd = Conexion()
        Dim lp = Carga(bd, a)
        ' Assert.Throws matches the exact type, so the job must throw System.Exception itself, not
        ' a subclass.
        Assert.Throws(Of Exception)(Function() ListadosParlamento.ListadosParlamento.ObtieneListAsisPer(bd, lp, #3/1/2036#, #3/31/2036#))

        Dim Reg = Conexion().Set(Of RegistroActividadRest)().AsEnumerable.Single(Function(x) x.IdRegistro > Antes)
        Assert.Equal("ListadosParlamento_ObtieneListAsisPer", Reg.JWT)
        Assert.StartsWith("ERROR:  ", Reg.Respuesta)
        Assert.Contains("ObtieneListAsisPer", Reg.Errores)
        ' The log time is compared with the database clock, not the local one, allowing five
        ' minutes of slack.
        Assert.InRange(Reg.FechaHora, Utilidades.AhoraOracle(bd).AddMinutes(-5), Utilidades.AhoraOracle(bd))
    End Sub

    <Fact>
    Public Sub ObtieneListAsisPerNoAcep_SolicitudesNoAceptadasConHorasHHmm()
        Dim bd = Conexion()
        Dim Dep = NuevoDep()
        Dim a = NuevaPersona(bd, Dep), b = NuevaPersona(bd, Dep)
        Dim Inc = NuevaIncidencia(bd, "PERMISO", "Permiso web")
        Dim s = Ausencia(a, Inc, #3/2/2037#, #3/2/2037#, 1)
        s.HORASTRABAJADASMAÑANA_D = New TimeSpan(7, 30, 0).Ticks
        s.HORASTRABAJADASTARDE_D = New TimeSpan(1, 5, 0).Ticks
        ' Accepted through state 3, so it is left out of the not-accepted list. The same goes for
        ' b's only absence.
        Ausencia(a, Inc, #3/3/2037#, #3/3/2037#, 1, 3)
        Ausencia(a, NuevaIncidencia(bd, "OTRO PERMISO"), #3/4/2037#, #3/5/2037#, 1, 2)
        Ausencia(b, Inc, #3/2/2037#, #3/2/2037#, 3)
        bd.SaveChanges()

        bd = Conexion()
        Dim Lista = ListadosParlamento.ListadosParlamento.ObtieneListAsisPerNoAcep(bd, Carga(bd, a, b))

        Assert.Equal(a.APELLIDOSNOMBRE, Lista.ListaPersonas.Single.ApellidosNombre)
        Dim Asis = Lista.ListaPersonas.Single.LisAsistencias.OrderBy(Function(x) x.FechaInicio).
            Select(Function(x) String.Join("|", x.DesAsistencia, x.Ndias, x.HorasTraManana, x.HorasTraTarde, x.Estado))
        ' This job takes no period. Hours come as HHmm without a colon (7:30 becomes 0730, 1:05
        ' becomes 0105), and with no web text the plain description is used.
        Assert.Equal({"Permiso web|1|0730|0105|PROPUESTA", "OTRO PERMISO|2|0000|0000|VISTO BUENO"}, Asis)
    End Sub

    <Fact>
    Public Sub GeneraRegistroCorreoExcepcion_DejaElCorreoEnCORREOS()
        Dim Rutina = "Prueba " & Marca()
        Dim Ex As Exception = Nothing
        Try
            Try
                Throw New InvalidOperationException("interna " & Rutina)
            Catch i As Exception
                ' The inner exception's message must reach the mail body as well as the outer
                ' one's.
                Throw New ApplicationException("externa", i)
            End Try
        Catch e As Exception
            Ex = e
        End Try

        ' With Nothing as the first argument the mail is still stored; it is read back through a
        ' new context.
        GeneraXHTMLPicadasEF.GeneraRegistroCorreoExcepcion(Nothing, Ex, Rutina)

        Dim bd = Conexion()
        ' Rutina carries a random mark, so only this run's mail matches the subject.
        Dim c = bd.CORREOS.Single(Function(x) x.ASUNTO = "Mensaje Automático. Error en " & Rutina)
        Dim Cuenta = bd.CUENTASCORREO.First(Function(x) x.CODIGO = "JALBEREN")
        Assert.Equal({Cuenta.IDCUENTA.ToString, Cuenta.REMITENTE, Cuenta.REMITENTE, "soporte@proveedor.example"},
                     {c.IDCUENTA.ToString, c.REMITENTE, c.DIRECCIONRESPUESTA, c.DESTINATARIO})
        Assert.StartsWith("Usuario: " & Utilidades.Usuario, c.CUERPO)
        Assert.Contains("Tipo excepción: System.ApplicationException: externa", c.CUERPO)
        Assert.Contains("interna " & Rutina, c.CUERPO)
        Assert.InRange(c.FECHACREACION, Utilidades.AhoraOracle(bd).AddMinutes(-5), Utilidades.AhoraOracle(bd))
    End Sub

End Class
