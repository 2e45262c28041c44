''' <summary>
''' Data shapes for attendance listings. A date-range container holds PersonaAsi entries, and each
''' person holds a list of Asistencia records. The range bounds are strings, while each record's own
''' span uses Date values.
''' </summary>
Public Class ListTeleTrabajoEntreFechas

    Public Property ListaPersonas As List(Of PersonaAsi)
    Public Property FechaInicio As String
    Public Property FechaFin As String

End Class

Public Class ListAsisEntreFechas

    Public Property ListaPersonas As List(Of PersonaAsi)
    Public Property FechaInicio As String
    Public Property FechaFin As String

    Public Property FechaIniBorr As String
    Public Property FechaFinBorr As String

End Class

Public Class PersonaAsi
    Public Property Nif As String
    Public Property ApellidosNombre As String
    Public Property LisAsistencias As List(Of Asistencia)
End Class

Public Class Asistencia
    Public Property idAsistencia As Integer = 0
    ''' <summary>
    ''' Most string properties of Asistencia start as empty strings, so a fresh instance reads
    ''' without null checks. Tipo starts as Nothing, and Ndias starts as zero.
    ''' </summary>
    Public Property DesAsistencia As String = ""
    Public Property FechaInicio As Date
    Public Property FechaFin As Date

    Public Property HorasTraManana As String = ""
    Public Property HorasTraTarde As String = ""

    Public Property Observaciones As String = ""
    Public Property ExpedienteECO As String = ""
    Public Property Estado As String = ""

    Public Property DesWeb As String = ""
    Public Property Tipo As String
    Public Property Ndias As Integer
End Class
