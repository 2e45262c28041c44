' Stand-in for DevExpress.XtraReports (XtraReport and its Parameter), the commercial report
' designer and renderer, which can't be had here and is not rebuilt. Only what
' ListadosParlamento.ObtienePDF calls, written from that caller; the PDF is drawn with PDFsharp.
'
' The layout is a small XML format of this stand-in's own (UTF-8), read from the stream's start:
'
'   <Informe Titulo="LISTADO DE AUSENCIAS">
'     <Parametro Nombre="Fecha"/>
'     <Parametro Nombre="Periodo"/>
'   </Informe>
'
' Informe/@Titulo is the title; each Parametro is a report parameter (Value Nothing, Visible True
' until the caller sets them). ExportToPdf prints, on A4 pages: the title, one line
' "Name: value" per visible parameter, then the data source: its public properties one per line,
' recursively; a list item by item ("1.", "2.", ... with the item's properties indented below);
' nested objects and lists one level further in. A new page starts when one fills.
Imports System.Reflection
Imports System.Xml
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace DevExpress.XtraReports.Parameters

    Public Class Parameter
        Public Property Name As String
        Public Property Value As Object
        Public Property Visible As Boolean = True
    End Class

End Namespace

Namespace DevExpress.XtraReports.UI

    Public Class XtraReport
        Private titulo As String = ""

        Public ReadOnly Property Parameters As New List(Of DevExpress.XtraReports.Parameters.Parameter)
        Public Property DataSource As Object

        ' loadState is not used: the layout has no state besides what is read here.
        Public Shared Function FromStream(stream As Stream, loadState As Boolean) As XtraReport
            stream.Position = 0
            Dim doc As New XmlDocument
            doc.Load(stream)
            Dim informe As New XtraReport
            informe.titulo = doc.DocumentElement.GetAttribute("Titulo")
            For Each nodo As XmlElement In doc.DocumentElement.SelectNodes("Parametro")
                informe.Parameters.Add(New DevExpress.XtraReports.Parameters.Parameter With {.Name = nodo.GetAttribute("Nombre")})
            Next
            Return informe
        End Function

        ' Writes the PDF into the stream and leaves it open, positioned at its end.
        Public Sub ExportToPdf(stream As Stream)
            FuentesDejaVu.Registra()
            Dim doc As New PdfDocument
            Dim hoja As New Paginas(doc)
            hoja.Linea(titulo, 0, hoja.FuenteTitulo)
            For Each p In Parameters.Where(Function(x) x.Visible)
                hoja.Linea(p.Name & ": " & Texto(p.Value), 0, hoja.Negrita)
            Next
            hoja.Linea("", 0, hoja.Normal)
            If DataSource IsNot Nothing Then Escribe(hoja, "", DataSource, 0)
            hoja.Cierra()
            doc.Save(stream, False)
            stream.Seek(0, SeekOrigin.End) ' PDFsharp leaves it at the start
        End Sub

        ' etiqueta is "Name: " for a property, "" for the data source or a list item.
        Private Shared Sub Escribe(hoja As Paginas, etiqueta As String, valor As Object, nivel As Integer)
            If EsSimple(valor) Then
                hoja.Linea(etiqueta & Texto(valor), nivel, hoja.Normal)
                Return
            End If
            If etiqueta <> "" Then
                hoja.Linea(etiqueta.TrimEnd(), nivel, hoja.Normal)
                nivel += 1
            End If
            If TypeOf valor Is IEnumerable Then
                Dim n As Integer = 0
                For Each item As Object In CType(valor, IEnumerable)
                    n += 1
                    If EsSimple(item) Then
                        hoja.Linea(n & ". " & Texto(item), nivel, hoja.Normal)
                    Else
                        hoja.Linea(n & ".", nivel, hoja.Negrita)
                        Escribe(hoja, "", item, nivel + 1)
                    End If
                Next
            Else
                For Each prop As PropertyInfo In valor.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                    If prop.GetIndexParameters().Length > 0 Then Continue For
                    Escribe(hoja, prop.Name & ": ", prop.GetValue(valor), nivel)
                Next
            End If
        End Sub

        Private Shared Function EsSimple(valor As Object) As Boolean
            Return valor Is Nothing OrElse TypeOf valor Is String OrElse valor.GetType().IsPrimitive OrElse valor.GetType().IsEnum OrElse
                   TypeOf valor Is Decimal OrElse TypeOf valor Is Date OrElse TypeOf valor Is TimeSpan OrElse TypeOf valor Is Guid
        End Function

        Private Shared Function Texto(valor As Object) As String
            If valor Is Nothing Then Return ""
            Return valor.ToString()
        End Function

        ' Draws lines top to bottom on A4 pages, wrapping long ones at spaces.
        Private Class Paginas
            Private Const Margen As Double = 50
            Private Const Sangria As Double = 15
            Private ReadOnly doc As PdfDocument
            Private pagina As PdfPage
            Private gfx As XGraphics
            Private y As Double

            Public ReadOnly Normal As New XFont("DejaVu Sans", 10, XFontStyleEx.Regular)
            Public ReadOnly Negrita As New XFont("DejaVu Sans", 10, XFontStyleEx.Bold)
            Public ReadOnly FuenteTitulo As New XFont("DejaVu Sans", 14, XFontStyleEx.Bold)

            Public Sub New(doc As PdfDocument)
                Me.doc = doc
                NuevaPagina()
            End Sub

            Private Sub NuevaPagina()
                If gfx IsNot Nothing Then gfx.Dispose()
                pagina = doc.AddPage()
                pagina.Size = PageSize.A4
                gfx = XGraphics.FromPdfPage(pagina)
                y = Margen
            End Sub

            Public Sub Linea(texto As String, nivel As Integer, fuente As XFont)
                Dim x As Double = Margen + nivel * Sangria
                Dim alto As Double = fuente.GetHeight() * 1.2
                For Each trozo As String In Trozos(texto, pagina.Width.Point - Margen - x, fuente)
                    If y + alto > pagina.Height.Point - Margen Then NuevaPagina()
                    gfx.DrawString(trozo, fuente, XBrushes.Black, x, y, XStringFormats.TopLeft)
                    y += alto
                Next
            End Sub

            Private Function Trozos(texto As String, ancho As Double, fuente As XFont) As List(Of String)
                Dim res As New List(Of String)
                Dim actual As String = ""
                For Each palabra As String In texto.Split(" "c)
                    Dim prueba As String = If(actual = "", palabra, actual & " " & palabra)
                    If actual <> "" AndAlso gfx.MeasureString(prueba, fuente).Width > ancho Then
                        res.Add(actual)
                        actual = palabra
                    Else
                        actual = prueba
                    End If
                Next
                res.Add(actual)
                Return res
            End Function

            Public Sub Cierra()
                gfx.Dispose()
            End Sub
        End Class
    End Class

    ' PDFsharp finds no fonts by itself on Linux: this serves Debian's DejaVu Sans for any family.
    Friend Class FuentesDejaVu
        Implements IFontResolver

        Private Const Carpeta As String = "/usr/share/fonts/truetype/dejavu/"

        Friend Shared Sub Registra()
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New FuentesDejaVu
        End Sub

        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo(If(bold, "DejaVuSans-Bold", "DejaVuSans"))
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Return File.ReadAllBytes(Carpeta & faceName & ".ttf")
        End Function
    End Class

End Namespace
