' Turns a stored report template into a PDF, and builds per-person attendance listings for web
' output. ObtienePDF decodes the template bytes as text, loads a DevExpress report from them,
' fills its parameters, binds the data source and exports the PDF into memory. The two listing
' methods walk a list of people and return a ListAsisEntreFechas holding one PersonaAsi for each
' person with matching records, each with its Asistencia entries. One method filters each person's
' own attendance collection by a date window. The other queries a database view for records whose
' last state is not "ACEPTADA".
Imports System.IO
Imports System.Reflection
Imports DevExpress.XtraReports.Parameters
Imports bdParlamento
Imports tsl5

Partial Public Class ListadosParlamento
    ''' <summary>
    ''' Keys in Parametros are matched against report parameter names, and a key with no matching
    ''' parameter is written to debug output and skipped.
    ''' </summary>
    Public Shared Function ObtienePDF(pl As bdParlamento.PLANTILLAS, Datasource As Object, Optional ByVal Parametros As Hashtable = Nothing) As MemoryStream
        Dim xtr As New DevExpress.XtraReports.UI.XtraReport
        Try
            Dim xtrep As String
            ' The template bytes are decoded as UTF-8 and then written back through a StreamWriter
            ' into a new MemoryStream, so the report is loaded from re-encoded text.
            xtrep = System.Text.Encoding.UTF8.GetString(pl.FICHEROS.FICHERO)
            Using sw As New StreamWriter(New MemoryStream)
                sw.Write(xtrep)
                ' Flush pushes the buffered text into the underlying MemoryStream before the
                ' report reads it.
                sw.Flush()
                Try
                    xtr = DevExpress.XtraReports.UI.XtraReport.FromStream(sw.BaseStream, True)
                Catch ex As ReflectionTypeLoadException
                    ' Collects the message of each loader exception, plus its inner message, one
                    ' per line, so the rethrown exception names every type that failed to load.
                    Dim errorString As String = ""
                    For Each exSub In ex.LoaderExceptions
                        errorString &= exSub.Message & vbCrLf
                        If exSub.InnerException IsNot Nothing Then errorString &= exSub.InnerException.Message & vbCrLf
                    Next
                    Throw (New Exception(errorString))
                End Try


            End Using

            Try
                ' If the report defines "Fecha", it gets the current time and is hidden. First
                ' throws when there is no such parameter, and the empty Catch ignores that case.
                Dim par As Parameter = (From p As Parameter In xtr.Parameters Where p.Name = "Fecha").First
                par.Value = Now
                par.Visible = False
            Catch ex As Exception
            End Try
            If Parametros IsNot Nothing Then
                For Each Item As DictionaryEntry In Parametros
                    Try
                        Dim par As Parameter = (From p As Parameter In xtr.Parameters Where p.Name = Item.Key).First
                        par.Value = Item.Value
                    Catch ex As Exception
                        Debug.Write(ex.Message)
                    End Try
                Next
            End If


            ' The data source is bound after the parameters are set, just before the export.
            xtr.DataSource = Datasource
            Dim ms As New MemoryStream
            xtr.ExportToPdf(ms)

            Return ms
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' People with no attendance record inside the window are left out of the result entirely.
    ''' </summary>
    Public Shared Function ObtieneListAsisPer(ByVal bd As parlamentoEntities, ByVal lp As List(Of bdParlamento.PERSONAS), ByVal FechaInicio As DateTime, ByVal FechaFin As DateTime) As ListAsisEntreFechas
        Dim JWT As String = ""
        Dim rest As New bdParlamento.RegistroActividadRest
        Try
            Dim lisAsisEntreFechas As New ListAsisEntreFechas
            lisAsisEntreFechas.FechaInicio = FechaInicio
            lisAsisEntreFechas.FechaFin = FechaFin
            Dim LisPersonas As New List(Of PersonaAsi)
            lisAsisEntreFechas.ListaPersonas = LisPersonas
            For Each p In lp
                ' A record counts only if it starts on or after FechaInicio and ends on or before
                ' FechaFin. A record that starts before FechaInicio is excluded even if it ends
                ' inside the window. With a null end date the comparison yields Nothing, which the
                ' filter treats as False.
                If p.ASISTENCIAS.Any(Function(x) x.FECHAOCURRENCIA >= FechaInicio And x.FECHAOCURRENCIAFIN <= FechaFin) Then
                    Dim Persona As New PersonaAsi
                    LisPersonas.Add(Persona)
                    Persona.ApellidosNombre = p.APELLIDOSNOMBRE
                    Dim LisAsisWeb As New List(Of Asistencia)
                    Persona.LisAsistencias = LisAsisWeb
                    ' The same window filter is applied again, with records ordered by start date.
                    For Each x In p.ASISTENCIAS.Where(Function(x1) x1.FECHAOCURRENCIA >= FechaInicio And x1.FECHAOCURRENCIAFIN <= FechaFin).OrderBy(Function(x1) x1.FECHAOCURRENCIA).ToList
                        Dim AsiWeb As New Asistencia
                        LisAsisWeb.Add(AsiWeb)
                        AsiWeb.idAsistencia = x.IDASISTENCIA
                        ' Double quotes become single quotes. A non-blank DESCRIPCIONWEB replaces
                        ' the plain description.
                        AsiWeb.DesAsistencia = x.INCIDENCIASCONTROLHORARIO.DESCRIPCION.Replace("""", "'")
                        If x.INCIDENCIASCONTROLHORARIO.DESCRIPCIONWEB IsNot Nothing AndAlso x.INCIDENCIASCONTROLHORARIO.DESCRIPCIONWEB.Trim <> "" Then AsiWeb.DesAsistencia = x.INCIDENCIASCONTROLHORARIO.DESCRIPCIONWEB.Replace("""", "'")
                        AsiWeb.FechaInicio = x.FECHAOCURRENCIA
                        If x.FECHAOCURRENCIAFIN.HasValue Then AsiWeb.FechaFin = x.FECHAOCURRENCIAFIN.Value
                        If x.NUMERODEDIAS.HasValue Then AsiWeb.Ndias = x.NUMERODEDIAS.Value

                        AsiWeb.HorasTraManana = x.HORASTRABAJADASMAÑANASTRING
                        AsiWeb.HorasTraTarde = x.HORASTRABAJADASTARDESTRING
                        ' Carriage returns and line feeds become spaces, so each observation stays
                        ' on one line.
                        If x.OBSERVACIONES IsNot Nothing AndAlso x.OBSERVACIONES <> "" Then AsiWeb.Observaciones = x.OBSERVACIONES.Replace(vbCr, " ").Replace(vbLf, " ")
                        AsiWeb.ExpedienteECO = x.EXPEDIENTEECO

                        ' "ENVIADA PETICIÓN" entries are ignored. The latest remaining state by
                        ' FECHAHORA wins, and ties go to the higher IDESTADOASISTENCIA. If no
                        ' other state exists, Estado is left unset.
                        If x.ESTADOSASISTENCIA.Any(Function(x1) x1.TIPOSESTADOSASISTENCIA.ESTADO <> "ENVIADA PETICIÓN") Then
                            Dim IDultimo = x.ESTADOSASISTENCIA.Where(Function(x1) x1.TIPOSESTADOSASISTENCIA.ESTADO <> "ENVIADA PETICIÓN").OrderByDescending(Function(x1) x1.FECHAHORA).ThenByDescending(Function(x1) x1.IDESTADOASISTENCIA).First.IDESTADO
                            ' A nonzero ID converts to True. An ID of zero gives an empty state
                            ' text.
                            If IDultimo Then
                                ' First throws if the state type is missing, and that error is
                                ' handled by the Catch below.
                                AsiWeb.Estado = bd.TIPOSESTADOSASISTENCIA.First(Function(x1) x1.IDTIPOESTADOASISTENCIA = IDultimo).ESTADO
                            Else
                                AsiWeb.Estado = ""
                            End If
                        End If
                    Next
                End If
            Next
            Return lisAsisEntreFechas
        Catch ex As Exception
            ' The failure is logged through Utilidades.AñadeLogRest with the stack trace and
            ' message. The rethrown exception carries only the stack trace and the empty JWT.
            rest.Respuesta = "ERROR:  " & ex.StackTrace
            rest.JWT = "ListadosParlamento_ObtieneListAsisPer"
            rest.Errores = "ERROR:  " & ex.StackTrace & vbCrLf & ex.Message & vbCrLf & JWT
            Utilidades.AñadeLogRest(bd, rest)
            Throw New Exception(ex.StackTrace & "  " & JWT)
        End Try
    End Function
    ''' <summary>
    ''' No date window is applied here, so FechaInicio and FechaFin of the result stay unset.
    ''' Records come from the V_ASISTENCIAS_EXTENDIDA view in the order the query returns them.
    ''' </summary>
    Public Shared Function ObtieneListAsisPerNoAcep(ByVal bd As parlamentoEntities, ByVal lp As List(Of bdParlamento.PERSONAS)) As ListAsisEntreFechas


        Try
            Dim lisAsisEntreFechas As New ListAsisEntreFechas


            Dim LisPersonas As New List(Of PersonaAsi)
            lisAsisEntreFechas.ListaPersonas = LisPersonas
            For Each p In lp
                ' The view is queried once for this check and again below to fetch the rows, so
                ' each person costs two queries.
                If bd.V_ASISTENCIAS_EXTENDIDA.Any(Function(x) x.IDPERSONA = p.IDPERSONA And x.ULTIMOESTADO <> "ACEPTADA") Then
                    Dim Persona As New PersonaAsi
                    LisPersonas.Add(Persona)
                    Persona.ApellidosNombre = p.APELLIDOSNOMBRE
                    Dim LisAsisWeb As New List(Of Asistencia)
                    Persona.LisAsistencias = LisAsisWeb
                    For Each x In bd.V_ASISTENCIAS_EXTENDIDA.Where(Function(x1) x1.IDPERSONA = p.IDPERSONA And x1.ULTIMOESTADO <> "ACEPTADA").ToList
                        Dim AsiWeb As New Asistencia
                        LisAsisWeb.Add(AsiWeb)
                        AsiWeb.idAsistencia = x.IDASISTENCIA
                        AsiWeb.DesAsistencia = x.DESCRIPCION
                        If x.DESCRIPCIONWEB IsNot Nothing AndAlso x.DESCRIPCIONWEB.Trim <> "" Then AsiWeb.DesAsistencia = x.DESCRIPCIONWEB.Replace("""", "'")
                        AsiWeb.FechaInicio = x.FECHAOCURRENCIA
                        If x.FECHAOCURRENCIAFIN.HasValue Then AsiWeb.FechaFin = x.FECHAOCURRENCIAFIN.Value
                        AsiWeb.Ndias = x.NUMERODEDIAS.Value
                        ' Ticks become "HHmm" text, for example 7 h 30 min gives "0730". ts.Hours
                        ' drops whole days, so 25 hours gives "0100".
                        Dim ts As TimeSpan = TimeSpan.FromTicks(x.HORASTRABAJADASMAÑANA_D.Value)
                        AsiWeb.HorasTraManana = ts.Hours.ToString.PadLeft(2, "0") & ts.Minutes.ToString.PadLeft(2, "0")
                        ts = TimeSpan.FromTicks(x.HORASTRABAJADASTARDE_D.Value)
                        AsiWeb.HorasTraTarde = ts.Hours.ToString.PadLeft(2, "0") & ts.Minutes.ToString.PadLeft(2, "0")
                        AsiWeb.Observaciones = x.OBSERVACIONES
                        AsiWeb.ExpedienteECO = x.EXPEDIENTEECO
                        ' The state comes straight from the view's ULTIMOESTADO rather than from
                        ' the state history.
                        AsiWeb.Estado = x.ULTIMOESTADO

                    Next
                End If
            Next
            Return lisAsisEntreFechas
        Catch ex As Exception
            ' The original message and stack trace are folded into a new exception's message.
            Throw New Exception(ex.Message & "ERROR:" & ex.StackTrace)
        End Try
    End Function
End Class
