Imports System.IO
Imports System.Text

''' <summary>
''' Writes an XHTML file from a template. The template (UTF-8) holds each named block once,
''' between two comments:
'''     &lt;!--BLOQUE NOMBRE--&gt; ...block... &lt;!--FIN NOMBRE--&gt;
''' The output keeps the template's text before the first block and after the last one, and
''' between them one copy of the named block per BloquesXHTML, in the order given, with each
''' parameter's code replaced by its value.
''' </summary>
Public Class xhtml

    Public Shared Sub CrearXHTML(plantilla As Byte(), FicheroDestino As String, bloques As BloquesXHTML())
        Dim texto As String = Encoding.UTF8.GetString(plantilla)
        Dim primero As Integer = texto.IndexOf("<!--BLOQUE ")
        Dim ultimo As Integer = texto.LastIndexOf("<!--FIN ")
        If primero < 0 OrElse ultimo < 0 Then Throw New Exception("La plantilla no tiene bloques")
        ultimo = texto.IndexOf("-->", ultimo) + 3

        Dim salida As New StringBuilder(texto.Substring(0, primero))
        For Each bloque In bloques
            Dim marcaInicio As String = "<!--BLOQUE " & bloque.NombreBloque & "-->"
            Dim inicio As Integer = texto.IndexOf(marcaInicio)
            Dim fin As Integer = texto.IndexOf("<!--FIN " & bloque.NombreBloque & "-->")
            If inicio < 0 OrElse fin < 0 Then Throw New Exception("La plantilla no tiene el bloque " & bloque.NombreBloque)
            inicio += marcaInicio.Length
            Dim copia As New StringBuilder(texto.Substring(inicio, fin - inicio))
            For Each parametro In bloque.Parametros
                copia.Replace(parametro.Codigo, If(parametro.Valor, ""))
            Next
            salida.Append(copia)
        Next
        salida.Append(texto.Substring(ultimo))
        File.WriteAllText(FicheroDestino, salida.ToString, New UTF8Encoding(False))
    End Sub

End Class
