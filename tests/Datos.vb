' All tests share one database: none runs alongside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Makes the rows each test needs (its own people, department, schedule and absences) and reads
''' back the files the jobs write. Rows are added with bd.Add, as the sets' AddObject does, so that
''' the context that saves them does not load every table first.
''' </summary>
Module Datos

    Private Contador As Integer = New Random().Next(1000000, 2000000000)

    Function Marca() As String
        Return Guid.NewGuid.ToString("N").Substring(0, 8).ToUpper
    End Function

    Function Conexion() As parlamentoEntities
        Return Utilidades.NuevaConexion(Utilidades.ObtieneCBD(), NivelLogs.Ninguno)
    End Function

    Function NuevoDep(Optional Nombre As String = "DEP") As DEPARTAMENTOS
        Return New DEPARTAMENTOS With {.DESCRIPCION = Nombre & " " & Marca()}
    End Function

    ''' <summary>
    ''' A person of the department with a morning schedule of their own: habitual 08:00-15:00,
    ''' possible 07:30-15:30, obliged 09:00-14:00, 7 hours (5 in the afternoon, Turno 7).
    ''' </summary>
    Function NuevaPersona(bd As parlamentoEntities, Dep As DEPARTAMENTOS, Optional Nombre As String = "PRUEBA",
                          Optional FactorPersonal As Boolean = False, Optional Turno As Integer = 6) As PERSONAS
        Contador += 1
        bd.Add(New EXCEPCIONESHORARIOS With {.IDHORARIO = Contador, .IDTURNO = Turno, .DESCRIPCION = "PRUEBA", .HORASTRABAJOTARDE = TimeSpan.FromHours(5),
            .HABITUALINICIOMAÑANA = TimeSpan.FromHours(8), .POSIBLEINICIOMAÑANA = New TimeSpan(7, 30, 0),
            .OBLIGADOINICIOMAÑANA = TimeSpan.FromHours(9), .OBLIGADOFINMAÑANA = TimeSpan.FromHours(14),
            .HABITUALFINMAÑANA = TimeSpan.FromHours(15), .POSIBLEFINMAÑANA = New TimeSpan(15, 30, 0),
            .HORASTRABAJOMAÑANA = TimeSpan.FromHours(7)})
        Dim m As String = Marca()
        Dim p As New PERSONAS With {.NIF = m, .APELLIDOSNOMBRE = Nombre & " " & m, .DEPARTAMENTO = Dep, .IDREGIMEN = 8,
                                    .LISTABLEPARAELHORARIO = True}
        p.HORARIOSPERSONAS.Add(New HORARIOSPERSONAS With {.IDHORARIO = Contador, .IDTURNO = Turno, .FECHAINICIO = #1/1/2000#,
                                                          .APLICAFACTPERSONHAB = FactorPersonal})
        bd.Add(p)
        Return p
    End Function

    ''' <summary>An incidence of kind NORMAL (Clase) and type INASISTENCIA (Tipo) unless told.</summary>
    Function NuevaIncidencia(bd As parlamentoEntities, Descripcion As String, Optional Web As String = Nothing,
                             Optional Tipo As Integer = 2, Optional Clase As Integer = 1) As INCIDENCIASCONTROLHORARIO
        Dim i As New INCIDENCIASCONTROLHORARIO With {.CODIGO = "PR" & Marca(), .DESCRIPCION = Descripcion, .DESCRIPCIONWEB = Web,
                                                     .IDENUMERACION = Clase, .IDTIPOINCIDENCIA = Tipo}
        bd.Add(i)
        Return i
    End Function

    ''' <summary>An absence from Desde to Hasta with its states, each one an hour after the last.</summary>
    Function Ausencia(p As PERSONAS, Inc As INCIDENCIASCONTROLHORARIO, Desde As Date, Hasta As Date,
                      ParamArray Estados() As Integer) As ASISTENCIAS
        Dim a As New ASISTENCIAS With {.INCIDENCIASCONTROLHORARIO = Inc, .FECHA = Desde, .FECHAHASTA = Hasta, .FECHAOCURRENCIA = Desde,
                                       .FECHAOCURRENCIAFIN = Hasta, .NUMERODEDIAS = (Hasta - Desde).Days + 1,
                                       .HORASTRABAJADASMAÑANA_D = 0, .HORASTRABAJADASTARDE_D = 0}
        For n As Integer = 0 To Estados.Length - 1
            a.ESTADOSASISTENCIA.Add(New ESTADOSASISTENCIA With {.IDESTADO = Estados(n), .FECHAHORA = Desde.AddDays(-20).AddHours(n)})
        Next
        p.ASISTENCIAS.Add(a)
        Return a
    End Function

    Sub Pica(p As PERSONAS, Dia As Date, ParamArray Horas() As String)
        For Each h In Horas
            p.PICADAS.Add(New PICADAS With {.HORA = Dia + TimeSpan.Parse(h)})
        Next
    End Sub

    Sub Extra(p As PERSONAS, Fecha As Date, Horas As TimeSpan)
        p.HORASEXTRAS.Add(New HORASEXTRAS With {.FECHAHORAINICIO = Fecha, .FECHAHORAFIN = Fecha, .HORASASUMAR = Horas,
                                                .FACTOR = 1, .DESCRIPCION = "PRUEBA"})
    End Sub

    ''' <summary>The people, in the order given, as a new context loads them.</summary>
    Function Carga(bd As parlamentoEntities, ParamArray Personas() As PERSONAS) As List(Of PERSONAS)
        Return Personas.Select(Function(p) bd.PERSONAS.First(Function(x) x.IDPERSONA = p.IDPERSONA)).ToList
    End Function

    Function Plantilla(bd As parlamentoEntities, Codigo As String) As PLANTILLAS
        Return bd.PLANTILLAS.First(Function(x) x.CODIGO = Codigo)
    End Function

    Function Temporal(Extension As String) As String
        Return Path.Combine(Path.GetTempPath(), "prueba_" & Marca() & Extension)
    End Function

    ReadOnly Xh As XNamespace = "http://www.w3.org/1999/xhtml"

    Function LeeXHTML(Fichero As String) As XDocument
        Dim Ajustes As New System.Xml.XmlReaderSettings With {.DtdProcessing = System.Xml.DtdProcessing.Parse, .XmlResolver = Nothing}
        Using r = System.Xml.XmlReader.Create(Fichero, Ajustes)
            Return XDocument.Load(r)
        End Using
    End Function

    Function Texto(Doc As XDocument, Etiqueta As String) As String
        Return Doc.Descendants(Xh + Etiqueta).First.Value
    End Function

    ''' <summary>Each row of the listing, a DATOSHOR, as "class>cell|cell|...".</summary>
    Function FilasDatos(Doc As XDocument) As List(Of String)
        Return Doc.Descendants(Xh + "tr").Where(Function(tr) tr.Elements(Xh + "td").Any AndAlso tr.Parent.Attribute("class") Is Nothing).
            Select(Function(tr) tr.Attribute("class").Value & ">" & String.Join("|", tr.Elements(Xh + "td").Select(Function(td) td.Value))).ToList
    End Function

    ''' <summary>The DATOSTOT row of totals, the same way.</summary>
    Function FilaTotales(Doc As XDocument) As String
        Dim tr = Doc.Descendants(Xh + "table").First(Function(t) CStr(t.Attribute("class")) = "totales").Elements(Xh + "tr")(1)
        Return tr.Attribute("class").Value & ">" & String.Join("|", tr.Elements(Xh + "td").Select(Function(td) td.Value))
    End Function

    ''' <summary>A cell's fill: its pattern and the colour under it, e.g. "SolidForeground FFFF00".</summary>
    Function Relleno(Hoja As ISheet, Fila As Integer, Columna As Integer) As String
        Dim st = CType(Hoja.GetRow(Fila).GetCell(Columna).CellStyle, XSSFCellStyle)
        If st.FillPattern = FillPattern.NoFill Then Return "NoFill"
        Dim c = If(st.FillPattern = FillPattern.SolidForeground, st.FillForegroundXSSFColor, st.FillBackgroundXSSFColor)
        Return st.FillPattern.ToString & " " & BitConverter.ToString(c.RGB).Replace("-", "")
    End Function

    Function Valor(Hoja As ISheet, Fila As Integer, Columna As Integer) As String
        Dim c = Hoja.GetRow(Fila)?.GetCell(Columna)
        If c Is Nothing Then Return ""
        Return If(c.CellType = CellType.Numeric, c.NumericCellValue.ToString, c.StringCellValue)
    End Function

End Module
