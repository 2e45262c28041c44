' The system's tables, one class each, named as the tables and their columns.
' A member ending in _D is a time column that holds ticks; the time and the "HH:mm" text of the
' same name derive from it.

Public Class PERSONAS
    ''' <summary>
    ''' Key marks the primary key; the six collections below join on a column of this same name in
    ''' their own tables.
    ''' </summary>
    <Key> Public Property IDPERSONA As Integer
    Public Property NIF As String
    Public Property APELLIDOSNOMBRE As String
    Public Property IDDEPARTAMENTO As Integer
    ''' <summary>
    ''' Nullable, so a person can have no regime; ENUMERACIONES6 is then Nothing after loading.
    ''' </summary>
    Public Property IDREGIMEN As Integer?
    Public Property FECHAALTA As Date?
    Public Property FECHABAJA As Date?
    Public Property LISTABLEPARAELHORARIO As Boolean

    ''' <summary>
    ''' On a reference navigation, ForeignKey names the column in this class that holds the link,
    ''' here IDDEPARTAMENTO.
    ''' </summary>
    <ForeignKey("IDDEPARTAMENTO")> Public Property DEPARTAMENTO As DEPARTAMENTOS
    ''' <summary>The person's regime.</summary>
    <ForeignKey("IDREGIMEN")> Public Property ENUMERACIONES6 As ENUMERACIONES
    ''' <summary>
    ''' On a collection, ForeignKey names the column in the child class, so
    ''' HORARIOSPERSONAS.IDPERSONA points back here. Each collection starts as an empty HashSet, so
    ''' it is never Nothing for a new person. EF Core fix-up adds the loaded child rows into it. The
    ''' classes here do not override Equals, so the sets compare rows by reference.
    ''' </summary>
    <ForeignKey("IDPERSONA")> Public Property HORARIOSPERSONAS As ICollection(Of HORARIOSPERSONAS) = New HashSet(Of HORARIOSPERSONAS)
    <ForeignKey("IDPERSONA")> Public Property PICADAS As ICollection(Of PICADAS) = New HashSet(Of PICADAS)
    <ForeignKey("IDPERSONA")> Public Property ASISTENCIAS As ICollection(Of ASISTENCIAS) = New HashSet(Of ASISTENCIAS)
    <ForeignKey("IDPERSONA")> Public Property HORASEXTRAS As ICollection(Of HORASEXTRAS) = New HashSet(Of HORASEXTRAS)
    <ForeignKey("IDPERSONA")> Public Property HORASMES As ICollection(Of HORASMES) = New HashSet(Of HORASMES)
    <ForeignKey("IDPERSONA")> Public Property DIASACOMPENSARPERSONAS As ICollection(Of DIASACOMPENSARPERSONAS) = New HashSet(Of DIASACOMPENSARPERSONAS)

    ' Free text that the listings fill.
    <NotMapped> Public Property LibreAlfabetico1 As String
    ''' <summary>
    ''' NotMapped keeps these out of the model: EF Core never reads or writes them, and their values
    ''' last only as long as the loaded object.
    ''' </summary>
    <NotMapped> Public Property LibreAlfabetico2 As String
    <NotMapped> Public Property LibreAlfabetico7 As String
End Class

Public Class DEPARTAMENTOS
    <Key> Public Property IDDEPARTAMENTO As Integer
    Public Property DESCRIPCION As String
End Class

''' <summary>
''' Values of the system's lists: kinds of incidence, turns, regimes...
''' </summary>
Public Class ENUMERACIONES
    <Key> Public Property IDENUMERACION As Integer
    Public Property DESCRIPCION As String
End Class

''' <summary>
''' Links IDPERSONA to an IDHORARIO and IDTURNO from FECHAINICIO; FECHAFIN is nullable here, while
''' TURNOSTEMPORALES always has both dates.
''' </summary>
Public Class HORARIOSPERSONAS
    <Key> Public Property IDHORARIOPERSONA As Integer
    Public Property IDPERSONA As Integer
    Public Property IDHORARIO As Integer
    Public Property IDTURNO As Integer
    Public Property FECHAINICIO As Date
    Public Property FECHAFIN As Date?
    Public Property APLICAFACTORUJIER As Boolean
    Public Property APLICAFACTPERSONHAB As Boolean
    Public Property HORAEXTRACOMPENSAMES As Boolean
    ''' <summary>
    ''' Each extra window is a pair of TimeSpan? times with its own nullable factor; any of them may
    ''' be Nothing, so readers must check HasValue.
    ''' </summary>
    Public Property HORAINICIOEXTRA1 As TimeSpan?
    Public Property HORAFINEXTRA1 As TimeSpan?
    Public Property FACTOREXTRA1 As Decimal?
    Public Property HORAINICIOEXTRA2 As TimeSpan?
    Public Property HORAFINEXTRA2 As TimeSpan?
    Public Property FACTOREXTRA2 As Decimal?
    Public Property FACTORVIESABDOM As Decimal?
    ''' <summary>
    ''' Joined on TURNOSTEMPORALES.IDHORARIOPERSONA, so each temporary turn belongs to one row of
    ''' this table.
    ''' </summary>
    <ForeignKey("IDHORARIOPERSONA")> Public Property TURNOSTEMPORALES As ICollection(Of TURNOSTEMPORALES) = New HashSet(Of TURNOSTEMPORALES)
End Class

Public Class TURNOSTEMPORALES
    <Key> Public Property IDTURNOTEMPORAL As Integer
    Public Property IDHORARIOPERSONA As Integer
    Public Property IDHORARIO As Integer
    Public Property IDTURNO As Integer
    Public Property FECHAINICIO As Date
    Public Property FECHAFIN As Date
End Class

''' <summary>
''' The times of a schedule and turn, for a period or, without dates, for always.
''' </summary>
Public Class EXCEPCIONESHORARIOS
    <Key> Public Property IDEXCEPCIONHORARIO As Integer
    Public Property IDHORARIO As Integer
    Public Property IDTURNO As Integer
    ''' <summary>
    ''' CargaHorario first looks for a row whose dates cover the day, then falls back to the first
    ''' row with FECHAINICIO Nothing. A row with either date Nothing never passes the covering test,
    ''' so First throws when no row covers the day and none is undated.
    ''' </summary>
    Public Property FECHAINICIO As Date?
    Public Property FECHAFIN As Date?
    Public Property DESCRIPCION As String
    ''' <summary>
    ''' The morning times are plain TimeSpan and always hold a value; the afternoon ones below are
    ''' nullable and need a Nothing check.
    ''' </summary>
    Public Property HABITUALINICIOMAÑANA As TimeSpan
    Public Property POSIBLEINICIOMAÑANA As TimeSpan
    Public Property OBLIGADOINICIOMAÑANA As TimeSpan
    Public Property OBLIGADOFINMAÑANA As TimeSpan
    Public Property HABITUALFINMAÑANA As TimeSpan
    Public Property POSIBLEFINMAÑANA As TimeSpan
    Public Property HORASTRABAJOMAÑANA As TimeSpan
    Public Property POSIBLEINICIOTARDE As TimeSpan?
    Public Property HABITUALFINTARDE As TimeSpan?
    Public Property POSIBLEFINTARDE As TimeSpan?
    Public Property HORASTRABAJOTARDE As TimeSpan?
    Public Property TRAMO1INICIO As TimeSpan?
    Public Property TRAMO1FIN As TimeSpan?
    Public Property TRAMO1FACTOR As Decimal?
    Public Property TRAMO2INICIO As TimeSpan?
    Public Property TRAMO2FIN As TimeSpan?
    Public Property TRAMO2FACTOR As Decimal?
End Class

Public Class PICADAS
    <Key> Public Property IDPICADA As Integer
    Public Property IDPERSONA As Integer
    ''' <summary>
    ''' HORA holds date and time together and is nullable, so readers must handle a row with no
    ''' time.
    ''' </summary>
    Public Property HORA As Date?
    Public Property IDINCIDENCIA As Integer?
End Class

Public Class INCIDENCIASCONTROLHORARIO
    <Key> Public Property IDINCIDENCIA As Integer
    Public Property CODIGO As String
    Public Property DESCRIPCION As String
    Public Property DESCRIPCIONWEB As String
    Public Property COMPENSAHORASHORARIO As Boolean
    ''' <summary>
    ''' Nothing when no amount is stored, whatever COMPENSAHORASHORARIO says.
    ''' </summary>
    Public Property HORASACOMPENSAR As TimeSpan?
    Public Property IDENUMERACION As Integer
    Public Property IDTIPOINCIDENCIA As Integer
    ''' <summary>The incidence's kind: NORMAL, INASISTENCIA, HORA INICIO MAÑANA...</summary>
    <ForeignKey("IDENUMERACION")> Public Property ENUMERACIONES As ENUMERACIONES
    ''' <summary>
    ''' Two navigations point to ENUMERACIONES; each ForeignKey ties one to its own column, so EF
    ''' Core builds two separate relationships instead of guessing.
    ''' </summary>
    <ForeignKey("IDTIPOINCIDENCIA")> Public Property TIPOINCIDENCIA As ENUMERACIONES
End Class

Public Class ASISTENCIAS
    <Key> Public Property IDASISTENCIA As Integer
    Public Property IDPERSONA As Integer
    Public Property IDINCIDENCIACONTROLHORARIO As Integer
    Public Property FECHA As Date
    Public Property FECHAHASTA As Date
    Public Property FECHAOCURRENCIA As Date
    Public Property FECHAOCURRENCIAFIN As Date?
    Public Property NUMERODEDIAS As Integer?
    ''' <summary>
    ''' Mapped columns hold TimeSpan ticks as Long?; 7:30 is stored as 270,000,000,000 (7.5 h ×
    ''' 36,000,000,000 ticks per hour).
    ''' </summary>
    Public Property HORASTRABAJADASMAÑANA_D As Long?
    Public Property HORASTRABAJADASTARDE_D As Long?
    Public Property OBSERVACIONES As String
    Public Property EXPEDIENTEECO As String
    <ForeignKey("IDINCIDENCIACONTROLHORARIO")> Public Property INCIDENCIASCONTROLHORARIO As INCIDENCIASCONTROLHORARIO
    <ForeignKey("IDASISTENCIA")> Public Property ESTADOSASISTENCIA As ICollection(Of ESTADOSASISTENCIA) = New HashSet(Of ESTADOSASISTENCIA)

    ''' <summary>
    ''' Reading converts through Tiempos.Tiempo and writing through Tiempos.Ticks, so Nothing
    ''' round-trips as Nothing and only the _D property reaches the database.
    ''' </summary>
    <NotMapped> Public Property HORASTRABAJADASMAÑANA As TimeSpan?
        Get
            Return Tiempos.Tiempo(HORASTRABAJADASMAÑANA_D)
        End Get
        Set(value As TimeSpan?)
            HORASTRABAJADASMAÑANA_D = Tiempos.Ticks(value)
        End Set
    End Property
    <NotMapped> Public Property HORASTRABAJADASTARDE As TimeSpan?
        Get
            Return Tiempos.Tiempo(HORASTRABAJADASTARDE_D)
        End Get
        Set(value As TimeSpan?)
            HORASTRABAJADASTARDE_D = Tiempos.Ticks(value)
        End Set
    End Property
    ''' <summary>
    ''' Nothing gives an empty string, and 25 hours 5 minutes gives "25:05" rather than wrapping at
    ''' a day.
    ''' </summary>
    <NotMapped> Public ReadOnly Property HORASTRABAJADASMAÑANASTRING As String
        Get
            Return Tiempos.HHmm(HORASTRABAJADASMAÑANA_D)
        End Get
    End Property
    <NotMapped> Public ReadOnly Property HORASTRABAJADASTARDESTRING As String
        Get
            Return Tiempos.HHmm(HORASTRABAJADASTARDE_D)
        End Get
    End Property
End Class

Public Class ESTADOSASISTENCIA
    <Key> Public Property IDESTADOASISTENCIA As Integer
    Public Property IDASISTENCIA As Integer
    Public Property IDESTADO As Integer
    Public Property FECHAHORA As Date
    <ForeignKey("IDESTADO")> Public Property TIPOSESTADOSASISTENCIA As TIPOSESTADOSASISTENCIA
End Class

Public Class TIPOSESTADOSASISTENCIA
    <Key> Public Property IDTIPOESTADOASISTENCIA As Integer
    Public Property ESTADO As String
End Class

''' <summary>
''' The view: one row per absence, with its incidence's texts and type, and its latest state.
''' </summary>
Public Class V_ASISTENCIAS_EXTENDIDA
    ''' <summary>
    ''' No Key attribute: OnModelCreating maps this class as keyless on the view, so its rows are
    ''' read-only copies that are never tracked.
    ''' </summary>
    Public Property IDASISTENCIA As Integer
    Public Property IDPERSONA As Integer
    Public Property IDINCIDENCIACONTROLHORARIO As Integer
    Public Property FECHAOCURRENCIA As Date
    Public Property FECHAOCURRENCIAFIN As Date?
    Public Property NUMERODEDIAS As Integer?
    ''' <summary>
    ''' Same tick columns as ASISTENCIAS, but this class has no TimeSpan or HH:mm wrappers; convert
    ''' with Tiempos where needed.
    ''' </summary>
    Public Property HORASTRABAJADASMAÑANA_D As Long?
    Public Property HORASTRABAJADASTARDE_D As Long?
    Public Property OBSERVACIONES As String
    Public Property EXPEDIENTEECO As String
    Public Property DESCRIPCION As String
    Public Property DESCRIPCIONWEB As String
    Public Property TIPOINCIDENCIA As String
    Public Property ULTIMOESTADO As String
End Class

Public Class FIESTAS
    <Key> Public Property IDFIESTA As Integer
    ''' <summary>
    ''' EsFiestaSabadoDomingo compares FECHA by exact equality, so a stored time-of-day part would
    ''' keep a holiday from matching.
    ''' </summary>
    Public Property FECHA As Date
End Class

Public Class HORASEXTRAS
    <Key> Public Property IDHORAEXTRA As Integer
    Public Property IDPERSONA As Integer
    Public Property FECHAHORAINICIO As Date
    Public Property FECHAHORAFIN As Date
    Public Property HORASASUMAR_D As Long?
    Public Property FACTOR As Decimal?
    Public Property DESCRIPCION As String

    <NotMapped> Public Property HORASASUMAR As TimeSpan?
        Get
            Return Tiempos.Tiempo(HORASASUMAR_D)
        End Get
        Set(value As TimeSpan?)
            HORASASUMAR_D = Tiempos.Ticks(value)
        End Set
    End Property
    ''' <summary>
    ''' Read-only alias of FECHAHORAINICIO that keeps its time of day; being NotMapped, it has no
    ''' column.
    ''' </summary>
    <NotMapped> Public ReadOnly Property FECHA As Date
        Get
            Return FECHAHORAINICIO
        End Get
    End Property
End Class

Public Class HORASMES
    <Key> Public Property IDHORASMES As Integer
    Public Property IDPERSONA As Integer
    Public Property FECHAINICIO As Date
    Public Property FECHAFIN As Date
    ''' <summary>
    ''' These columns are TimeSpan? mapped directly, not stored as ticks, so they have no _D twin.
    ''' </summary>
    Public Property HORASJORNADAHABITUAL As TimeSpan?
    Public Property HORASTRABAJADASJORNADAHABITUAL As TimeSpan?
    Public Property SALDOJORNADAHABITUAL As TimeSpan?
    Public Property HORASTRABAJADASFUERAJORNADAHABITUALEXTX1 As TimeSpan?
    Public Property HORASCURSOS As TimeSpan?
    Public Property SALDOHORASRECUPERABLES As TimeSpan?
End Class

Public Class DIASACOMPENSARPERSONAS
    <Key> Public Property IDDIAACOMPENSAR As Integer
    Public Property IDPERSONA As Integer
    Public Property FECHA As Date
    Public Property NUMERODIAS As Integer?
End Class

Public Class PLANTILLAS
    <Key> Public Property IDPLANTILLA As Integer
    Public Property CODIGO As String
    Public Property IDFICHERO As Integer
    <ForeignKey("IDFICHERO")> Public Property FICHEROS As FICHEROS
End Class

Public Class FICHEROS
    <Key> Public Property IDFICHERO As Integer
    ''' <summary>
    ''' The whole file content as a byte array; PLANTILLAS reaches it through IDFICHERO.
    ''' </summary>
    Public Property FICHERO As Byte()
End Class

Public Class CUENTASCORREO
    <Key> Public Property IDCUENTA As Integer
    Public Property CODIGO As String
    Public Property REMITENTE As String
End Class

''' <summary>
''' An e-mail queued to be sent.
''' </summary>
Public Class CORREOS
    <Key> Public Property IDCORREO As Integer
    Public Property IDCUENTA As Integer
    Public Property ASUNTO As String
    Public Property CUERPO As String
    Public Property DESTINATARIO As String
    Public Property DIRECCIONRESPUESTA As String
    Public Property REMITENTE As String
    ''' <summary>
    ''' There is IDCUENTA but no navigation to CUENTASCORREO, so the account must be looked up by
    ''' its ID.
    ''' </summary>
    Public Property FECHACREACION As Date
End Class

''' <summary>
''' A log entry of the system's activity.
''' </summary>
Public Class RegistroActividadRest
    <Key> Public Property IdRegistro As Integer
    Public Property Respuesta As String
    Public Property JWT As String
    Public Property Errores As String
    ''' <summary>
    ''' AñadeLogRest overwrites FechaHora with the database server's time before saving.
    ''' </summary>
    Public Property FechaHora As Date
End Class

''' <summary>
''' Friend, so these conversions serve only this assembly's entity classes.
''' </summary>
Friend Module Tiempos
    Function Tiempo(ticks As Long?) As TimeSpan?
        ' Nothing passes through as Nothing, matching a null column.
        If ticks Is Nothing Then Return Nothing
        Return TimeSpan.FromTicks(ticks.Value)
    End Function

    Function Ticks(valor As TimeSpan?) As Long?
        If valor Is Nothing Then Return Nothing
        Return valor.Value.Ticks
    End Function

    ''' <summary>"HH:mm", hours past 24 kept and the sign apart.</summary>
    Function HHmm(ticks As Long?) As String
        If ticks Is Nothing Then Return ""
        ' The sign is taken off before formatting, so hours and minutes print unsigned. For
        ' example, -54,000,000,000 ticks is -1:30; Abs gives 1:30, Fix(1.5) is 1, and the result
        ' is "-01:30". Seconds are dropped, and 100 hours prints as "100:00" because "00" only
        ' pads.
        Dim valor As TimeSpan = TimeSpan.FromTicks(Math.Abs(ticks.Value))
        Return If(ticks.Value < 0, "-", "") & Fix(valor.TotalHours).ToString("00") & ":" & valor.Minutes.ToString("00")
    End Function
End Module
