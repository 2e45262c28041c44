''' <summary>
''' Flat dated records: DiasExtra counts days as an integer, while HoraExtra keeps its hours as
''' text.
''' </summary>
Public Class DiasExtra
    Public Property Fecha As Date
    Public Property Descripcion As String
    Public Property nuDias As Integer
End Class

Public Class HoraExtra
    Public Property Fecha As Date
    Public Property Horas As String
    Public Property Descripcion As String
End Class
