' Stand-in for DevExpress.Spreadsheet, the commercial spreadsheet component, which can't be had
' here. Only the members that ListadosParlamento.ExcelResumenAsistencia and
' GeneraXHTMLPicadasEF.Generar call, written from those callers; the file work goes to NPOI.
'
' The book is a small model: each sheet's name, its cells (value and the format the code set) and
' its column widths. LoadDocument reads the template into the model with NPOI. SaveDocument writes
' the model into an NPOI workbook: the loaded one when the format is the same (so the template keeps
' its own look), otherwise a new one of the target format that gets the template's values, bold
' cells and column widths. Cells whose format was set get a style built from the model; identical
' styles are shared (xls allows about 4000).
'
' Addresses: Cells("A9") and Rows("9") are one-based as in Excel; Cells(row, column) is zero-based.
' A cell's Value reads back what was set (an Integer stays an Integer) or, for a template cell, a
' String, Double or Boolean. Numbers are written as numeric cells, anything else as text.
Imports NPOI.SS.UserModel
Imports NPOI.HSSF.UserModel
Imports NPOI.XSSF.UserModel

Namespace DevExpress.Spreadsheet

    Public Enum DocumentFormat
        Xls
        Xlsx
    End Enum

    Public Enum BorderLineStyle
        None
        Thin
        [Double]
    End Enum

    Public Enum PatternType
        None
        Solid
        LightUp
        LightVertical
    End Enum

    Public Enum SpreadsheetHorizontalAlignment
        General
        Left
        Center
        Right
    End Enum

    Public Class Workbook
        Private ReadOnly hojas As New List(Of Worksheet)
        Private origen As IWorkbook
        Private formatoOrigen As DocumentFormat

        ''' <summary>
        ''' A Workbook that was never loaded has no sheets in this stub, so Worksheets(0) throws,
        ''' while a new DevExpress Workbook starts with one worksheet.
        ''' </summary>
        Public ReadOnly Property Worksheets(index As Integer) As Worksheet
            Get
                Return hojas(index)
            End Get
        End Property

        Public Sub LoadDocument(bytes As Byte(), format As DocumentFormat)
            Using ms As New MemoryStream(bytes)
                If format = DocumentFormat.Xls Then origen = New HSSFWorkbook(ms) Else origen = New XSSFWorkbook(ms)
            End Using
            formatoOrigen = format
            hojas.Clear()
            For s As Integer = 0 To origen.NumberOfSheets - 1
                Dim sh As ISheet = origen.GetSheetAt(s)
                Dim hoja As New Worksheet With {.Name = sh.SheetName}
                Dim ultimaColumna As Integer = 0
                For r As Integer = sh.FirstRowNum To sh.LastRowNum
                    Dim fila As IRow = sh.GetRow(r)
                    If fila Is Nothing Then Continue For
                    For Each celda As ICell In fila.Cells
                        Dim c As Cell = hoja.Cells(celda.RowIndex, celda.ColumnIndex)
                        c.Value = LeeValor(celda)
                        c.Negrita = celda.CellStyle.GetFont(origen).IsBold
                        ultimaColumna = Math.Max(ultimaColumna, celda.ColumnIndex)
                    Next
                Next
                For col As Integer = 0 To ultimaColumna
                    If sh.GetColumnWidth(col) <> sh.DefaultColumnWidth * 256 Then hoja.Anchos(col) = CInt(sh.GetColumnWidth(col))
                Next
                hojas.Add(hoja)
            Next
        End Sub

        Public Function SaveDocument(format As DocumentFormat) As Byte()
            Dim libro As IWorkbook
            ' When the target format differs from the loaded one, the new book gets only the
            ' model's values, bold, column widths and the formats the code set. The template's
            ' fills, borders, merged cells and formulas are lost, whereas DevExpress saves the
            ' whole document in either format.
            Dim reutiliza As Boolean = origen IsNot Nothing AndAlso format = formatoOrigen
            If reutiliza Then
                libro = origen
            ElseIf format = DocumentFormat.Xls Then
                libro = New HSSFWorkbook()
            Else
                libro = New XSSFWorkbook()
            End If

            Dim estilos As New Dictionary(Of String, ICellStyle)
            Dim sinFormato As String = New Cell(Nothing, 0, 0).ClaveFormato()
            For s As Integer = 0 To hojas.Count - 1
                Dim hoja As Worksheet = hojas(s)
                Dim sh As ISheet
                If reutiliza Then
                    sh = libro.GetSheetAt(s)
                    libro.SetSheetName(s, hoja.Name)
                Else
                    sh = libro.CreateSheet(hoja.Name)
                End If
                For Each ancho In hoja.Anchos
                    sh.SetColumnWidth(ancho.Key, ancho.Value)
                Next
                For Each c As Cell In hoja.Celdas.Values
                    Dim fila As IRow = If(sh.GetRow(c.Fila), sh.CreateRow(c.Fila))
                    Dim celda As ICell = If(fila.GetCell(c.Columna), fila.CreateCell(c.Columna))
                    EscribeValor(celda, c.Value)
                    Dim clave As String = c.ClaveFormato()
                    If clave <> sinFormato Then
                        If Not estilos.ContainsKey(clave) Then estilos(clave) = CreaEstilo(libro, c)
                        celda.CellStyle = estilos(clave)
                    End If
                Next
            Next

            Using ms As New MemoryStream
                libro.Write(ms)
                Return ms.ToArray()
            End Using
        End Function

        Private Shared Function LeeValor(celda As ICell) As Object
            Select Case celda.CellType
                Case CellType.String : Return celda.StringCellValue
                Case CellType.Numeric : Return celda.NumericCellValue
                Case CellType.Boolean : Return celda.BooleanCellValue
                ' Formula cells read as Nothing in this stub, while DevExpress gives their
                ' calculated value. Such a cell is written back only when the loaded book is
                ' reused.
                Case Else : Return Nothing
            End Select
        End Function

        Private Shared Sub EscribeValor(celda As ICell, valor As Object)
            If valor Is Nothing Then Return
            Select Case Type.GetTypeCode(valor.GetType())
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    celda.SetCellValue(Convert.ToDouble(valor))
                Case TypeCode.Boolean
                    celda.SetCellValue(CBool(valor))
                Case Else
                    celda.SetCellValue(valor.ToString())
            End Select
        End Sub

        Private Shared Function CreaEstilo(libro As IWorkbook, c As Cell) As ICellStyle
            Dim st As ICellStyle = libro.CreateCellStyle()

            If c.Fill.PatternType <> PatternType.None Then
                If c.Fill.PatternType = PatternType.Solid Then
                    st.FillPattern = FillPattern.SolidForeground
                    PonColor(libro, st, "fg", c.Fill.BackgroundColor)
                Else
                    st.FillPattern = If(c.Fill.PatternType = PatternType.LightUp, FillPattern.ThinForwardDiagonals, FillPattern.ThinVerticalBands)
                    PonColor(libro, st, "fg", If(c.Fill.PatternColor.IsEmpty, Color.Black, c.Fill.PatternColor))
                    If Not c.Fill.BackgroundColor.IsEmpty Then PonColor(libro, st, "bg", c.Fill.BackgroundColor)
                End If
            End If

            If c.Negrita OrElse Not c.Font.Color.IsEmpty Then
                Dim f As IFont = libro.CreateFont()
                f.IsBold = c.Negrita
                If Not c.Font.Color.IsEmpty Then
                    If TypeOf f Is XSSFFont Then CType(f, XSSFFont).SetColor(ColorX(c.Font.Color)) Else f.Color = Indice(libro, c.Font.Color)
                End If
                st.SetFont(f)
            End If

            Dim lados = {("left", c.Borders.LeftBorder), ("right", c.Borders.RightBorder), ("top", c.Borders.TopBorder), ("bottom", c.Borders.BottomBorder)}
            For Each lado In lados
                If lado.Item2.LineStyle = BorderLineStyle.None Then Continue For
                Dim estilo As BorderStyle = If(lado.Item2.LineStyle = BorderLineStyle.Double, BorderStyle.Double, BorderStyle.Thin)
                Select Case lado.Item1
                    Case "left" : st.BorderLeft = estilo
                    Case "right" : st.BorderRight = estilo
                    Case "top" : st.BorderTop = estilo
                    Case "bottom" : st.BorderBottom = estilo
                End Select
                PonColor(libro, st, lado.Item1, If(lado.Item2.Color.IsEmpty, Color.Black, lado.Item2.Color))
            Next

            Select Case c.Alignment.Horizontal
                Case SpreadsheetHorizontalAlignment.Left : st.Alignment = HorizontalAlignment.Left
                Case SpreadsheetHorizontalAlignment.Center : st.Alignment = HorizontalAlignment.Center
                Case SpreadsheetHorizontalAlignment.Right : st.Alignment = HorizontalAlignment.Right
            End Select
            Return st
        End Function

        ' donde: "fg" and "bg" are the fill's colours, the rest are border sides.
        Private Shared Sub PonColor(libro As IWorkbook, st As ICellStyle, donde As String, c As Color)
            Dim xs As XSSFCellStyle = TryCast(st, XSSFCellStyle)
            If xs IsNot Nothing Then
                Select Case donde
                    Case "fg" : xs.SetFillForegroundColor(ColorX(c))
                    Case "bg" : xs.SetFillBackgroundColor(ColorX(c))
                    Case "left" : xs.SetLeftBorderColor(ColorX(c))
                    Case "right" : xs.SetRightBorderColor(ColorX(c))
                    Case "top" : xs.SetTopBorderColor(ColorX(c))
                    Case "bottom" : xs.SetBottomBorderColor(ColorX(c))
                End Select
            Else
                Dim i As Short = Indice(libro, c)
                Select Case donde
                    Case "fg" : st.FillForegroundColor = i
                    Case "bg" : st.FillBackgroundColor = i
                    Case "left" : st.LeftBorderColor = i
                    Case "right" : st.RightBorderColor = i
                    Case "top" : st.TopBorderColor = i
                    Case "bottom" : st.BottomBorderColor = i
                End Select
            End If
        End Sub

        Private Shared Function ColorX(c As Color) As XSSFColor
            Return New XSSFColor(New Byte() {255, c.R, c.G, c.B})
        End Function

        ' xls has a palette of 56 colours: the nearest one is taken.
        Private Shared Function Indice(libro As IWorkbook, c As Color) As Short
            Return CType(libro, HSSFWorkbook).GetCustomPalette().FindSimilarColor(c.R, c.G, c.B).Indexed
        End Function
    End Class

    Public Class Worksheet
        Public Property Name As String
        Friend ReadOnly Celdas As New Dictionary(Of (Integer, Integer), Cell)
        ' Column widths in 1/256 of a character, as NPOI takes them.
        Friend ReadOnly Anchos As New Dictionary(Of Integer, Integer)

        ' One-based address as in Excel: "A9" is row 8, column 0.
        Public ReadOnly Property Cells(reference As String) As Cell
            Get
                Dim letras As String = New String(reference.Trim().TakeWhile(Function(ch) Char.IsLetter(ch)).ToArray()).ToUpperInvariant()
                Dim columna As Integer = 0
                For Each ch As Char In letras
                    columna = columna * 26 + (AscW(ch) - AscW("A"c) + 1)
                Next
                Return Cells(CInt(reference.Trim().Substring(letras.Length)) - 1, columna - 1)
            End Get
        End Property

        ' Zero-based row and column.
        Public ReadOnly Property Cells(row As Integer, column As Integer) As Cell
            Get
                If Not Celdas.ContainsKey((row, column)) Then Celdas((row, column)) = New Cell(Me, row, column)
                Return Celdas((row, column))
            End Get
        End Property

        ' One-based row number as text, as in Excel: "9" is row 8.
        Public ReadOnly Property Rows(reference As String) As Row
            Get
                Return New Row(Me, CInt(reference) - 1)
            End Get
        End Property
    End Class

    Public Class Row
        Private ReadOnly hoja As Worksheet
        Private ReadOnly indice As Integer

        Friend Sub New(hoja As Worksheet, indice As Integer)
            Me.hoja = hoja
            Me.indice = indice
        End Sub

        ' Copies the values and formats of the other row's cells into this row.
        Public Sub CopyFrom(source As Row)
            For Each c As Cell In source.hoja.Celdas.Values.Where(Function(x) x.Fila = source.indice).ToList()
                hoja.Cells(indice, c.Columna).CopiaDe(c)
            Next
        End Sub
    End Class

    Public Class Cell
        Private ReadOnly hoja As Worksheet
        Friend ReadOnly Fila As Integer
        Friend ReadOnly Columna As Integer
        ' Bold comes only from the template, so a converted book keeps it.
        Friend Negrita As Boolean

        ''' <summary>
        ''' Value is a plain Object in this stub, so an Integer reads back as an Integer. DevExpress
        ''' uses a CellValue and stores every number as a Double.
        ''' </summary>
        Public Property Value As Object
        Public ReadOnly Property Fill As New Fill
        Public ReadOnly Property Font As New SpreadsheetFont
        Public ReadOnly Property Borders As New Borders
        Public ReadOnly Property Alignment As New Alignment

        Friend Sub New(hoja As Worksheet, fila As Integer, columna As Integer)
            Me.hoja = hoja
            Me.Fila = fila
            Me.Columna = columna
        End Sub

        ' The width of the cell's whole column.
        Public Property ColumnWidthInCharacters As Double
            Get
                Return If(hoja.Anchos.ContainsKey(Columna), hoja.Anchos(Columna) / 256.0, 8.0)
            End Get
            Set(value As Double)
                hoja.Anchos(Columna) = CInt(value * 256)
            End Set
        End Property

        Friend Function ClaveFormato() As String
            Dim b As Borders = Borders
            Return String.Join("|", Fill.BackgroundColor.ToArgb(), Fill.PatternType, Fill.PatternColor.ToArgb(), Font.Color.ToArgb(), Negrita,
                               b.LeftBorder.LineStyle, b.LeftBorder.Color.ToArgb(), b.RightBorder.LineStyle, b.RightBorder.Color.ToArgb(),
                               b.TopBorder.LineStyle, b.TopBorder.Color.ToArgb(), b.BottomBorder.LineStyle, b.BottomBorder.Color.ToArgb(),
                               Alignment.Horizontal)
        End Function

        Friend Sub CopiaDe(o As Cell)
            Value = o.Value
            Negrita = o.Negrita
            Fill.BackgroundColor = o.Fill.BackgroundColor
            Fill.PatternType = o.Fill.PatternType
            Fill.PatternColor = o.Fill.PatternColor
            Font.Color = o.Font.Color
            For Each par In {(Borders.LeftBorder, o.Borders.LeftBorder), (Borders.RightBorder, o.Borders.RightBorder),
                             (Borders.TopBorder, o.Borders.TopBorder), (Borders.BottomBorder, o.Borders.BottomBorder)}
                par.Item1.LineStyle = par.Item2.LineStyle
                par.Item1.Color = par.Item2.Color
            Next
            Alignment.Horizontal = o.Alignment.Horizontal
        End Sub
    End Class

    Public Class Fill
        Private fondo As Color = Color.Empty

        ' Setting a colour on a cell with no fill makes the fill solid.
        Public Property BackgroundColor As Color
            Get
                Return fondo
            End Get
            Set(value As Color)
                fondo = value
                If PatternType = PatternType.None Then PatternType = PatternType.Solid
            End Set
        End Property

        ' With a pattern other than Solid, PatternColor draws the pattern over BackgroundColor.
        Public Property PatternType As PatternType = PatternType.None
        Public Property PatternColor As Color = Color.Empty
    End Class

    Public Class SpreadsheetFont
        Public Property Color As Color = Color.Empty
    End Class

    Public Class Border
        Public Property LineStyle As BorderLineStyle = BorderLineStyle.None
        ' Black when left empty.
        Public Property Color As Color = Color.Empty
    End Class

    Public Class Borders
        Public ReadOnly Property LeftBorder As New Border
        Public ReadOnly Property RightBorder As New Border
        Public ReadOnly Property TopBorder As New Border
        Public ReadOnly Property BottomBorder As New Border

        Public Sub SetAllBorders(color As Color, style As BorderLineStyle)
            For Each b As Border In {LeftBorder, RightBorder, TopBorder, BottomBorder}
                b.Color = color
                b.LineStyle = style
            Next
        End Sub
    End Class

    Public Class Alignment
        Public Property Horizontal As SpreadsheetHorizontalAlignment = SpreadsheetHorizontalAlignment.General
    End Class

End Namespace
