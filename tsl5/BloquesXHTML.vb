''' <summary>
''' One copy of a named block of an XHTML template, with the values of its parameters.
''' </summary>
Public Class BloquesXHTML
    Public Property NombreBloque As String
    Public Property Parametros As ParametroXHTML()
End Class

''' <summary>
''' A parameter of a block: its code in the template ($001, $020, $100...) and the text that
''' replaces it.
''' </summary>
Public Class ParametroXHTML
    Public Property Codigo As String
    Public Property Valor As String
End Class
