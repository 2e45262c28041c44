''' <summary>
''' Does the host's part: opens the database, takes the period and the people, calls each job and
''' keeps its files. Arguments: start and end (yyyy-MM-dd), the folder for the files and, to store
''' the month's hours, "actualizames".
''' </summary>
Module Principal

    ''' <summary>
    ''' Returns 1 for too few arguments and 0 when it reaches the end; a failing job does not change
    ''' the code, because Trabajo catches it.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("Uso: Ejemplo.exe inicio(yyyy-MM-dd) fin(yyyy-MM-dd) carpeta [actualizames]")
            Return 1
        End If
        ' UTF-8 without a byte-order mark, so accented names print correctly and redirected output
        ' starts with no BOM bytes.
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        ' ParseExact throws on any other shape, before any job runs and outside Trabajo, so bad
        ' dates end the program with an exception.
        Dim FechaInicio As Date = Date.ParseExact(args(0), "yyyy-MM-dd", Nothing)
        Dim FechaFin As Date = Date.ParseExact(args(1), "yyyy-MM-dd", Nothing)
        Dim Carpeta As String = args(2)
        ' Does nothing if the folder already exists.
        Directory.CreateDirectory(Carpeta)

        ' One context serves every job; the first access to bd.PERSONAS makes it load all tables.
        Dim bd As parlamentoEntities = Utilidades.NuevaConexion(Utilidades.ObtieneCBD(), NivelLogs.Ninguno)
        ' Sorted in memory by department id, then by name; every person is included.
        Dim lp As List(Of PERSONAS) = bd.PERSONAS.OrderBy(Function(x) x.IDDEPARTAMENTO).ThenBy(Function(x) x.APELLIDOSNOMBRE).ToList

        Trabajo("ObtieneHorasExtras",
            Sub()
                ' The listing fills LibreAlfabetico1 and LibreAlfabetico2 on each person, so the
                ' loop must come after this call.
                Dim Filas = ListadosParlamento.ListadosParlamento.ObtieneHorasExtras(lp, FechaInicio, FechaFin)
                For Each p In lp
                    Console.WriteLine("  " & p.APELLIDOSNOMBRE & ": periodo " & p.LibreAlfabetico1 & ", total " & p.LibreAlfabetico2)
                Next
                Console.WriteLine("  " & Filas.Count & " horas extra en el periodo")
            End Sub)

        Trabajo("ObtieneDiasExtras",
            Sub()
                ' This call fills LibreAlfabetico7 on each person for the loop below.
                Dim Filas = ListadosParlamento.ListadosParlamento.ObtieneDiasExtras(lp, FechaInicio, FechaFin)
                For Each p In lp
                    Console.WriteLine("  " & p.APELLIDOSNOMBRE & ": " & p.LibreAlfabetico7 & " días a compensar")
                Next
                Console.WriteLine("  " & Filas.Count & " días extra en el periodo")
            End Sub)

        Trabajo("ExcelResumenAsistencia",
            Sub() Guarda(Carpeta, "ResumenAsistencia.xlsx", ListadosParlamento.ListadosParlamento.ExcelResumenAsistencia(bd, lp, FechaInicio, FechaFin)))

        Trabajo("ObtieneListAsisPer",
            Sub()
                Dim Lista = ListadosParlamento.ListadosParlamento.ObtieneListAsisPer(bd, lp, FechaInicio, FechaFin)
                Escribe(Lista)
                Dim Parametros As New Hashtable From {{"Periodo", args(0) & " a " & args(1)}}
                ' First throws if no template has CODIGO LISTASIS; Trabajo then reports it and the
                ' run goes on.
                Dim Pdf = ListadosParlamento.ListadosParlamento.ObtienePDF(bd.PLANTILLAS.First(Function(x) x.CODIGO = "LISTASIS"), Lista, Parametros)
                Guarda(Carpeta, "Ausencias.pdf", Pdf.ToArray)
            End Sub)

        Trabajo("ObtieneListAsisPerNoAcep",
            Sub() Escribe(ListadosParlamento.ListadosParlamento.ObtieneListAsisPerNoAcep(bd, lp)))

        ' Looked up outside any Trabajo, so a missing LISTPICA template ends Main with an
        ' exception; the three Generar jobs share this template.
        Dim Plantilla As PLANTILLAS = bd.PLANTILLAS.First(Function(x) x.CODIGO = "LISTPICA")
        Trabajo("Generar",
            Sub()
                Dim Fichero As String = Path.Combine(Carpeta, "Picadas.xhtml")
                Dim Listado = New GeneraXHTMLPicadasEF(Plantilla).Generar(bd, FechaInicio, FechaFin, False, lp, Fichero, Background:=False)
                For Each Dep In Listado.ListaDepartamento
                    For Each Per In Dep.LisPersonas
                        Console.WriteLine("  " & Dep.NombreDepartamento & " / " & Per.ApellidosNombre & ": a trabajar " & Per.TotalesPeriodo.TotalHorasATrabajar &
                                          ", trabajadas " & Per.TotalesPeriodo.TotalHorasTrabajadas & ", saldo " & Per.TotalesPeriodo.TotalSaldo)
                    Next
                Next
                Console.WriteLine("  escrito " & Fichero)
            End Sub)

        Trabajo("Generar (incumplimiento)",
            Sub()
                Dim Fichero As String = Path.Combine(Carpeta, "Incumplimiento.xls")
                Call New GeneraXHTMLPicadasEF(Plantilla).Generar(bd, FechaInicio, FechaFin, False, lp, Fichero, Incumplimiento:=True)
                Console.WriteLine("  escrito " & Fichero)
            End Sub)

        ' The fourth argument must be exactly actualizames; the comparison is case-sensitive.
        If args.Length > 3 AndAlso args(3) = "actualizames" Then
            Trabajo("Generar (actualiza mes)",
                Sub()
                    Call New GeneraXHTMLPicadasEF(Plantilla).Generar(bd, FechaInicio, FechaFin, True, lp, Path.Combine(Carpeta, "PicadasMes.xhtml"))
                    Console.WriteLine("  horas del mes guardadas")
                End Sub)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Runs a job; one that throws is reported and queued as a support e-mail, and the run goes on.
    ''' </summary>
    Private Sub Trabajo(Nombre As String, Accion As Action)
        Console.WriteLine(Nombre)
        Try
            Accion()
        Catch ex As Exception
            Console.WriteLine("  ERROR: " & ex.Message)
            ' Reporting happens inside the Catch, so an exception thrown here leaves Trabajo and
            ' stops the run.
            GeneraXHTMLPicadasEF.GeneraRegistroCorreoExcepcion(Nothing, ex, Nombre)
        End Try
    End Sub

    Private Sub Guarda(Carpeta As String, Nombre As String, Datos As Byte())
        ' WriteAllBytes replaces any file of the same name.
        File.WriteAllBytes(Path.Combine(Carpeta, Nombre), Datos)
        Console.WriteLine("  escrito " & Path.Combine(Carpeta, Nombre))
    End Sub

    Private Sub Escribe(Lista As ListAsisEntreFechas)
        ' Prints one line per absence, grouped by person in list order.
        For Each Per In Lista.ListaPersonas
            For Each Asi In Per.LisAsistencias
                Console.WriteLine("  " & Per.ApellidosNombre & ": " & Asi.DesAsistencia & " " & Asi.FechaInicio.ToShortDateString & "-" &
                                  Asi.FechaFin.ToShortDateString & " " & Asi.HorasTraManana & " " & Asi.Estado)
            Next
        Next
    End Sub

End Module
