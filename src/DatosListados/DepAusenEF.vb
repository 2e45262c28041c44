' Plain data holders nested three levels deep: a department with a period lists people, and each
' person lists dated absence entries.
Namespace DatosListados
Public Class DepAusenEF
    Public Property Departamento As String
    Public Property LisPerAuse As List(Of PerAusenEF)
    ''' <summary>
    ''' The period bounds are strings, unlike the Date in Ausencia, so callers must parse or format
    ''' them.
    ''' </summary>
    Public Property FechaInicio As String
    Public Property FechaFin As String
End Class
Public Class PerAusenEF
    Public Property Nif As String
    Public Property ApellidosNombre As String
    Public Property LisAusencias As List(Of Ausencia)
End Class

Public Class Ausencia
    Public Property DesIncidencia As String
    Public Property Fecha As Date
End Class
End Namespace
