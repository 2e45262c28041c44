''' <summary>
''' Nested data shape for a listing over a date range. Departments contain people, people contain
''' per-date entries, and each entry holds PicadaAsistencia rows. A TotalPeriodo hangs off both each
''' person and each date entry, and its eight fields repeat the hour columns of PicadaAsistencia
''' with a Total prefix. Hour values are strings throughout, except the range-wide HorasTraPeriodo,
''' which is a Double.
''' </summary>
Public Class ListadoPicadasEntreFechas
    Public Property ListaDepartamento As List(Of Departamento)
    Public Property FechaInicio As String
    Public Property FechaFin As String

    Public Property HorasTraPeriodo As Double

End Class

Public Class Departamento
    Public Property NombreDepartamento As String
    Public Property LisPersonas As List(Of PersonaCH)
End Class

Public Class PersonaCH
    Public Property ApellidosNombre As String
    Public Property LisFechasTurnos As List(Of FechaTurno)
    Public Property TotalesPeriodo As TotalPeriodo
End Class

Public Class FechaTurno
    Public Property DesFechaTurno As String = ""
    Public Property LisPicadasAsistencias As List(Of PicadaAsistencia)
    Public Property TotalesPeriodo As TotalPeriodo
End Class

Public Class PicadaAsistencia
    Public Property Fecha As String

    Public Property Hora As String

    Public Property HoraReal As String

    Public Property Incidencia As String

    Public Property HorasATrabajar As String

    Public Property HorasTrabajadas As String

    Public Property HorasExtraACompensar As String

    Public Property HorasExtraAguardar As String

    Public Property Saldo As String

    Public Property HorasRecuperables As String

    Public Property HorasIncumplimiento As String

    Public Property HorasTrabajadasTarde As String

    Public Property NumeroPicada As String

    ''' <summary>
    ''' Color starts as a single space rather than an empty string, so a fresh row already has a
    ''' non-empty value.
    ''' </summary>
    Public Property Color As String = " "

End Class

Public Class TotalPeriodo
    Public Property TotalHorasATrabajar As String
    Public Property TotalHorasTrabajadas As String
    Public Property TotalHorasExtraACompensar As String
    Public Property TotalHorasExtraAguardar As String
    Public Property TotalSaldo As String
    Public Property TotalHorasRecuperables As String
    Public Property TotalHorasIncumplimiento As String
    Public Property TotalHorasTrabajadasTarde As String
End Class
