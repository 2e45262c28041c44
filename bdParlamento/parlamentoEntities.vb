Imports Microsoft.EntityFrameworkCore
Imports Microsoft.Extensions.Logging

''' <summary>
''' The system's database. Its tables are loaded when first used; each set is a query over the
''' rows loaded, and SaveChanges inserts what was added to a set or to a person's collections.
''' </summary>
Public Class parlamentoEntities
    Inherits DbContext

    ''' <summary>
    ''' Shared by all contexts, so the logger factory is built once per process; AddDebug sends the
    ''' SQL log to the Debug listeners.
    ''' </summary>
    Private Shared ReadOnly RegistroDebug As ILoggerFactory = LoggerFactory.Create(Sub(b) b.AddDebug())
    ''' <summary>
    ''' Read in OnConfiguring, which EF Core calls when the context first needs its options, not in
    ''' the constructor.
    ''' </summary>
    Private ReadOnly Cadena As String
    Private ReadOnly Nivel As NivelLogs
    ''' <summary>
    ''' Also serves as the loaded flag: it is Nothing until Carga has run to the end.
    ''' </summary>
    Private Vista As List(Of V_ASISTENCIAS_EXTENDIDA)

    Public Sub New(Cadena As String, Nivel As NivelLogs)
        Me.Cadena = Cadena
        Me.Nivel = Nivel
    End Sub

    ''' <summary>
    ''' Each access builds a new ConjuntoBD over Set(Of T).Local, the rows the context tracks. These
    ''' are the loaded rows plus added ones not yet saved, without those marked deleted.
    ''' </summary>
    Public ReadOnly Property PERSONAS As ConjuntoBD(Of PERSONAS)
        Get
            Return Tabla(Of PERSONAS)()
        End Get
    End Property
    Public ReadOnly Property PLANTILLAS As ConjuntoBD(Of PLANTILLAS)
        Get
            Return Tabla(Of PLANTILLAS)()
        End Get
    End Property
    Public ReadOnly Property FIESTAS As ConjuntoBD(Of FIESTAS)
        Get
            Return Tabla(Of FIESTAS)()
        End Get
    End Property
    Public ReadOnly Property INCIDENCIASCONTROLHORARIO As ConjuntoBD(Of INCIDENCIASCONTROLHORARIO)
        Get
            Return Tabla(Of INCIDENCIASCONTROLHORARIO)()
        End Get
    End Property
    Public ReadOnly Property TIPOSESTADOSASISTENCIA As ConjuntoBD(Of TIPOSESTADOSASISTENCIA)
        Get
            Return Tabla(Of TIPOSESTADOSASISTENCIA)()
        End Get
    End Property
    Public ReadOnly Property ENUMERACIONES As ConjuntoBD(Of ENUMERACIONES)
        Get
            Return Tabla(Of ENUMERACIONES)()
        End Get
    End Property
    Public ReadOnly Property EXCEPCIONESHORARIOS As ConjuntoBD(Of EXCEPCIONESHORARIOS)
        Get
            Return Tabla(Of EXCEPCIONESHORARIOS)()
        End Get
    End Property
    Public ReadOnly Property CUENTASCORREO As ConjuntoBD(Of CUENTASCORREO)
        Get
            Return Tabla(Of CUENTASCORREO)()
        End Get
    End Property
    Public ReadOnly Property CORREOS As ConjuntoBD(Of CORREOS)
        Get
            Return Tabla(Of CORREOS)()
        End Get
    End Property
    ''' <summary>
    ''' The view comes from the list Carga filled once; its rows are untracked copies, so
    ''' SaveChanges and later edits to the tables do not refresh them.
    ''' </summary>
    Public ReadOnly Property V_ASISTENCIAS_EXTENDIDA As ConjuntoBD(Of V_ASISTENCIAS_EXTENDIDA)
        Get
            Carga()
            Return New ConjuntoBD(Of V_ASISTENCIAS_EXTENDIDA)(Vista, Me)
        End Get
    End Property

    ''' <summary>
    ''' Every table property goes through here, so the first access to any one of them loads all of
    ''' them.
    ''' </summary>
    Private Function Tabla(Of T As Class)() As ConjuntoBD(Of T)
        Carga()
        Return New ConjuntoBD(Of T)(Me.Set(Of T)().Local, Me)
    End Function

    ''' <summary>
    ''' Loads every table once, so that EF Core's fix-up fills the navigations.
    ''' </summary>
    Private Sub Carga()
        ' If any Load below throws, Vista stays Nothing and the next access runs every query
        ' again.
        If Vista IsNot Nothing Then Return
        ' Each Load queries a whole table and tracks its rows. Fix-up fills navigations such as
        ' PERSONAS.DEPARTAMENTO or the person's collections, whichever side loads first.
        ' RegistroActividadRest is in the model but is not loaded here.
        Me.Set(Of DEPARTAMENTOS)().Load()
        Me.Set(Of ENUMERACIONES)().Load()
        Me.Set(Of PERSONAS)().Load()
        Me.Set(Of HORARIOSPERSONAS)().Load()
        Me.Set(Of TURNOSTEMPORALES)().Load()
        Me.Set(Of EXCEPCIONESHORARIOS)().Load()
        Me.Set(Of PICADAS)().Load()
        Me.Set(Of INCIDENCIASCONTROLHORARIO)().Load()
        Me.Set(Of ASISTENCIAS)().Load()
        Me.Set(Of ESTADOSASISTENCIA)().Load()
        Me.Set(Of TIPOSESTADOSASISTENCIA)().Load()
        Me.Set(Of FIESTAS)().Load()
        Me.Set(Of HORASEXTRAS)().Load()
        Me.Set(Of HORASMES)().Load()
        Me.Set(Of DIASACOMPENSARPERSONAS)().Load()
        Me.Set(Of PLANTILLAS)().Load()
        Me.Set(Of FICHEROS)().Load()
        Me.Set(Of CUENTASCORREO)().Load()
        Me.Set(Of CORREOS)().Load()
        ' Keyless entities are not tracked, so the view is kept as a plain list.
        Vista = Me.Set(Of V_ASISTENCIAS_EXTENDIDA)().AsNoTracking().ToList()
    End Sub

    Protected Overrides Sub OnConfiguring(optionsBuilder As DbContextOptionsBuilder)
        ' The Npgsql provider, so the database is PostgreSQL.
        optionsBuilder.UseNpgsql(Cadena)
        If Nivel = NivelLogs.Debug Then optionsBuilder.UseLoggerFactory(RegistroDebug)
    End Sub

    Protected Overrides Sub OnModelCreating(modelBuilder As ModelBuilder)
        ' Types are registered one by one because the context exposes no DbSet properties. Without
        ' a DbSet, EF Core names each table after its class, and keys and relationships come from
        ' the Key and ForeignKey attributes.
        For Each tipo In {GetType(DEPARTAMENTOS), GetType(ENUMERACIONES), GetType(PERSONAS), GetType(HORARIOSPERSONAS),
                          GetType(TURNOSTEMPORALES), GetType(EXCEPCIONESHORARIOS), GetType(PICADAS), GetType(INCIDENCIASCONTROLHORARIO),
                          GetType(ASISTENCIAS), GetType(ESTADOSASISTENCIA), GetType(TIPOSESTADOSASISTENCIA), GetType(FIESTAS),
                          GetType(HORASEXTRAS), GetType(HORASMES), GetType(DIASACOMPENSARPERSONAS), GetType(PLANTILLAS),
                          GetType(FICHEROS), GetType(CUENTASCORREO), GetType(CORREOS), GetType(RegistroActividadRest)}
            modelBuilder.Entity(tipo)
        Next
        ' The view has no key, so it is mapped with HasNoKey and ToView and can be read but not
        ' saved.
        modelBuilder.Entity(Of V_ASISTENCIAS_EXTENDIDA)().HasNoKey().ToView("V_ASISTENCIAS_EXTENDIDA")
    End Sub

End Class

''' <summary>
''' A set of the context: a query over the rows that the context has loaded.
''' </summary>
Public Class ConjuntoBD(Of T As Class)
    Implements IQueryable(Of T)

    ''' <summary>
    ''' An in-memory LINQ to Objects query: operators chained on a ConjuntoBD run over the loaded
    ''' rows, never as SQL.
    ''' </summary>
    Private ReadOnly Filas As IQueryable(Of T)
    Private ReadOnly Contexto As DbContext

    Friend Sub New(Filas As IEnumerable(Of T), Contexto As DbContext)
        ' AsQueryable wraps the collection without copying it, so a set over Local sees rows added
        ' or loaded later.
        Me.Filas = Filas.AsQueryable()
        Me.Contexto = Contexto
    End Sub

    ''' <summary>
    ''' Adds a new row, inserted by SaveChanges.
    ''' </summary>
    Public Sub AddObject(Entidad As T)
        ' Add marks the row Added in the context; for a table set it appears at once in Local, and
        ' SaveChanges inserts it.
        Contexto.Add(Entidad)
    End Sub

    Public ReadOnly Property ElementType As Type Implements IQueryable.ElementType
        Get
            Return Filas.ElementType
        End Get
    End Property
    Public ReadOnly Property Expression As Linq.Expressions.Expression Implements IQueryable.Expression
        Get
            Return Filas.Expression
        End Get
    End Property
    Public ReadOnly Property Provider As IQueryProvider Implements IQueryable.Provider
        Get
            Return Filas.Provider
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return Filas.GetEnumerator()
    End Function
    ''' <summary>
    ''' Non-generic enumeration delegates to the generic one.
    ''' </summary>
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class
