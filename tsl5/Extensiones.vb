Imports System.Runtime.CompilerServices

Public Module Extensiones

    Private ReadOnly Meses As String() = {"Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio",
                                          "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre"}

    ''' <summary>
    ''' The month's name in Spanish, whatever the current culture.
    ''' </summary>
    <Extension()>
    Public Function MesCastellano(Fecha As Date) As String
        Return Meses(Fecha.Month - 1)
    End Function

End Module
