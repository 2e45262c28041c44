' Builds an attendance summary spreadsheet for a date range from a stored template and returns it
' as xlsx bytes. A header block of month names and weekday letters is written across the sheet
' starting at column C, with one column per day and both end dates included. People are then
' grouped by department, and each department after the first gets its own copy of the header rows.
' Each person gets a row of day numbers colored for weekends, holidays and attendance records,
' plus a count of record days in column B. Row bookkeeping mixes zero-based Cells(row, col)
' indices with one-based A1 references, and fila carries the current Excel row throughout.
Imports System.Drawing
Imports tsl5.Extensiones
Imports bdParlamento

Partial Public Class ListadosParlamento

    Public Shared Function ExcelResumenAsistencia(ByVal bd As parlamentoEntities, ByVal listaPersonas As List(Of PERSONAS), ByVal FechaInicio As Date, ByVal FechaFin As Date) As Byte()

        ' sCadena is appended to every rethrown error message, but nothing in this method assigns
        ' it.
        Dim sCadena As String = ""

        Try

            ' The colors form the cell legend: red for weekends and holidays, grey for a record
            ' whose incidence matches no keyword, and the others chosen by words in the incidence
            ' description; granate and naranja are used for headers and department labels.
            Dim ColorRojo As Color = Color.FromArgb(255, 255, 0, 0)
            Dim ColorAmarillo As Color = Color.FromArgb(255, 255, 255, 0)
            Dim ColorAzul As Color = Color.FromArgb(255, 0, 176, 240)
            Dim ColorVerde As Color = Color.FromArgb(255, 146, 208, 80)
            Dim ColorOcre As Color = Color.FromArgb(255, 255, 192, 0)
            Dim ColorGris As Color = Color.FromArgb(255, 128, 128, 128)
            Dim colorGranate As Color = Color.FromArgb(255, 128, 0, 0)
            Dim colorNaranja As Color = Color.FromArgb(255, 226, 107, 10)

            Dim wbk As New DevExpress.Spreadsheet.Workbook
            ' First throws if no template with code RESINCEF exists; the template is read as
            ' legacy Xls although the result is saved as Xlsx.
            Dim plantilla As Byte() = (From x In bd.PLANTILLAS Where x.CODIGO = "RESINCEF").First.FICHEROS.FICHERO
            wbk.LoadDocument(plantilla, DevExpress.Spreadsheet.DocumentFormat.Xls)

            'cabeceras fijas a todas las plantillas


            Dim numeroDias As Double = FechaFin.Subtract(FechaInicio).TotalDays
            ' Excel rows 9 and 10 hold the header labels in columns A and B; the department loop
            ' later copies both rows as a block, so all header formatting and day cells must be
            ' written before that loop.
            wbk.Worksheets(0).Cells("A9").Fill.BackgroundColor = colorGranate
            wbk.Worksheets(0).Cells("A9").Font.Color = Color.White
            wbk.Worksheets(0).Cells("A9").Borders.SetAllBorders(Color.Black, DevExpress.Spreadsheet.BorderLineStyle.Thin)

            wbk.Worksheets(0).Cells("B9").Fill.BackgroundColor = colorGranate
            wbk.Worksheets(0).Cells("B9").Font.Color = Color.White
            wbk.Worksheets(0).Cells("B9").Borders.SetAllBorders(Color.Black, DevExpress.Spreadsheet.BorderLineStyle.Thin)

            wbk.Worksheets(0).Cells("A10").Fill.BackgroundColor = colorGranate
            wbk.Worksheets(0).Cells("A10").Borders.SetAllBorders(Color.Black, DevExpress.Spreadsheet.BorderLineStyle.Thin)

            wbk.Worksheets(0).Cells("B10").Value = "Días"
            wbk.Worksheets(0).Cells("B10").Fill.BackgroundColor = colorGranate
            wbk.Worksheets(0).Cells("B10").Font.Color = Color.White
            wbk.Worksheets(0).Cells("B10").Borders.SetAllBorders(Color.Black, DevExpress.Spreadsheet.BorderLineStyle.Thin)

            ' fila is the one-based Excel row just below the header, so zero-based Cells(fila - 1,
            ' …) is Excel row 10 (weekday letters) and Cells(fila - 2, …) is Excel row 9 (month
            ' names).
            Dim fila As Integer = 10

            ' mes_actual holds the label of the month whose span is still open, and contMes holds
            ' the day offset where that span began.
            Dim mes_actual As String = FechaInicio.MesCastellano & " " & FechaInicio.Year.ToString
            Dim contMes As Integer = 0
            ' The range includes both ends: 1 to 31 March gives 30, so i runs from 0 to 30 and
            ' fills 31 columns, C through AG. A fractional difference stops at the last whole day,
            ' and an end date before the start skips the loop.
            For i As Double = 0 To numeroDias
                Dim nombreDia As DayOfWeek = FechaInicio.AddDays(i).DayOfWeek

                Dim mes_i As String = FechaInicio.AddDays(i).MesCastellano & " " & FechaInicio.AddDays(i).Year.ToString

                ' On the first day of a new month, the closed month's label goes to the column
                ' where it began, with a double left border there and a double right border on the
                ' column before it. For 28 January to 3 February, the January label lands in
                ' column C when i = 4, and contMes becomes 4.
                If mes_actual <> mes_i Then

                    'escribir el nombre del mes
                    wbk.Worksheets(0).Cells(fila - 2, 2 + contMes).Value = mes_actual
                    wbk.Worksheets(0).Cells((fila - 2), 2 + contMes).Font.Color = Color.White
                    wbk.Worksheets(0).Cells((fila - 2), 2 + contMes).Borders.LeftBorder.LineStyle = DevExpress.Spreadsheet.BorderLineStyle.Double
                    wbk.Worksheets(0).Cells((fila - 2), 2 + contMes).Borders.LeftBorder.Color = Color.Black
                    wbk.Worksheets(0).Cells((fila - 2), (2 + (contMes - 1))).Borders.RightBorder.LineStyle = DevExpress.Spreadsheet.BorderLineStyle.Double
                    wbk.Worksheets(0).Cells((fila - 2), (2 + (contMes - 1))).Borders.RightBorder.Color = Color.Black

                    contMes = i
                    mes_actual = mes_i
                End If


                ' Days are written as Spanish initials, with X for Wednesday so that it differs
                ' from Tuesday's M.
                Select Case nombreDia
                    Case DayOfWeek.Sunday
                        wbk.Worksheets(0).Cells(fila - 1, 2 + i).Value = "D"
                    Case DayOfWeek.Monday
                        wbk.Worksheets(0).Cells(fila - 1, 2 + i).Value = "L"
                    Case DayOfWeek.Tuesday
                        wbk.Worksheets(0).Cells(fila - 1, 2 + i).Value = "M"
                    Case DayOfWeek.Wednesday
                        wbk.Worksheets(0).Cells(fila - 1, 2 + i).Value = "X"
                    Case DayOfWeek.Thursday
                        wbk.Worksheets(0).Cells(fila - 1, 2 + i).Value = "J"
                    Case DayOfWeek.Friday
                        wbk.Worksheets(0).Cells(fila - 1, 2 + i).Value = "V"
                    Case DayOfWeek.Saturday
                        wbk.Worksheets(0).Cells(fila - 1, 2 + i).Value = "S"
                End Select


                ' Each day column is narrowed to three characters, which also sets the width of
                ' the person rows below.
                wbk.Worksheets(0).Cells(fila - 1, 2 + i).Borders.SetAllBorders(Color.Black, DevExpress.Spreadsheet.BorderLineStyle.Thin)
                wbk.Worksheets(0).Cells(fila - 1, 2 + i).ColumnWidthInCharacters = 3
                wbk.Worksheets(0).Cells(fila - 1, 2 + i).Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center
                wbk.Worksheets(0).Cells(fila - 1, 2 + i).Fill.BackgroundColor = colorGranate
                wbk.Worksheets(0).Cells(fila - 2, 2 + i).Fill.BackgroundColor = colorGranate
                wbk.Worksheets(0).Cells(fila - 1, 2 + i).Font.Color = Color.White

            Next
            'escribir ultimo mes del apartado
            wbk.Worksheets(0).Cells(fila - 2, 2 + contMes).Value = mes_actual
            wbk.Worksheets(0).Cells((fila - 2), 2 + contMes).Font.Color = Color.White
            wbk.Worksheets(0).Cells((fila - 2), 2 + contMes).Borders.LeftBorder.LineStyle = DevExpress.Spreadsheet.BorderLineStyle.Double
            wbk.Worksheets(0).Cells((fila - 2), 2 + contMes).Borders.LeftBorder.Color = Color.Black
            wbk.Worksheets(0).Cells((fila - 2), 2 + numeroDias).Borders.RightBorder.LineStyle = DevExpress.Spreadsheet.BorderLineStyle.Double
            wbk.Worksheets(0).Cells((fila - 2), 2 + numeroDias).Borders.RightBorder.Color = Color.Black
            ' fila becomes 11, the first Excel row under the header.
            fila += 1

            ' Groups follow the order in which each IDDEPARTAMENTO first appears in listaPersonas.
            For Each per In listaPersonas.GroupBy(Function(x) x.IDDEPARTAMENTO)
                ' Only the first group sees fila = 11, because every group has at least one person
                ' and each person advances fila; that group's department name goes into A10 of the
                ' existing header instead of new rows.
                If fila = 11 Then
                    wbk.Worksheets(0).Cells("A" & (fila - 1).ToString.Trim).Borders.SetAllBorders(Color.Black, DevExpress.Spreadsheet.BorderLineStyle.Thin)
                    wbk.Worksheets(0).Cells("A" & (fila - 1).ToString.Trim).Value = per.ElementAtOrDefault(0).DEPARTAMENTO.DESCRIPCION
                    wbk.Worksheets(0).Cells("A" & (fila - 1).ToString.Trim).Fill.BackgroundColor = colorNaranja
                Else
                    ' Each later department gets a fresh header: Excel rows 9 and 10, including
                    ' month labels and weekday letters, are copied to the next two rows. The new
                    ' name then overwrites column A of the copied row 10, which still holds the
                    ' first department's name.
                    wbk.Worksheets(0).Rows(fila.ToString).CopyFrom(wbk.Worksheets(0).Rows("9"))
                    fila += 1
                    wbk.Worksheets(0).Rows(fila.ToString).CopyFrom(wbk.Worksheets(0).Rows("10"))

                    wbk.Worksheets(0).Cells("A" & fila.ToString.Trim).Borders.SetAllBorders(Color.Black, DevExpress.Spreadsheet.BorderLineStyle.Thin)
                    wbk.Worksheets(0).Cells("A" & fila.ToString.Trim).Value = per.ElementAtOrDefault(0).DEPARTAMENTO.DESCRIPCION
                    wbk.Worksheets(0).Cells("A" & fila.ToString.Trim).Fill.BackgroundColor = colorNaranja

                    fila += 1
                End If

                ' Members are taken by a second pass over the whole list, in list order, rather
                ' than from the group itself.
                For Each p In listaPersonas.Where(Function(x) x.IDDEPARTAMENTO = per.Key)
                    wbk.Worksheets(0).Cells("A" & fila.ToString.Trim).Value = p.APELLIDOSNOMBRE
                    wbk.Worksheets(0).Cells("A" & fila.ToString.Trim).Borders.SetAllBorders(Color.Black, DevExpress.Spreadsheet.BorderLineStyle.Thin)

                    wbk.Worksheets(0).Cells("B" & fila.ToString.Trim).Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center
                    wbk.Worksheets(0).Cells("B" & fila.ToString.Trim).Borders.SetAllBorders(Color.Black, DevExpress.Spreadsheet.BorderLineStyle.Thin)

                    Dim numeroDiasAsistencia As Integer = 0
                    For i As Double = 0 To numeroDias

                        ' Cells(fila - 1, …) is zero-based, so this is the same Excel row as the A
                        ' and B references above; each day cell shows its day of the month.
                        wbk.Worksheets(0).Cells((fila - 1), 2 + i).Value = FechaInicio.AddDays(i).Day
                        wbk.Worksheets(0).Cells((fila - 1), 2 + i).Borders.SetAllBorders(Color.Black, DevExpress.Spreadsheet.BorderLineStyle.Thin)


                        Dim nombreDia As DayOfWeek = FechaInicio.AddDays(i).DayOfWeek

                        Dim fecha As Date = FechaInicio.AddDays(i).Date

                        Dim fiest As Boolean = False

                        ' Weekends and dates found in FIESTAS are marked red and flagged so that
                        ' no attendance is shown or counted on them; FIESTAS is queried once per
                        ' person per day.
                        If bd.FIESTAS.Any(Function(x) x.FECHA = fecha) Or nombreDia = DayOfWeek.Sunday Or nombreDia = DayOfWeek.Saturday Then
                            wbk.Worksheets(0).Cells((fila - 1), 2 + i).Fill.BackgroundColor = ColorRojo
                            fiest = True
                        End If

                        'Comprobar si tiene una asistencia ese dia (en propuesta o aceptada --> marcado en gris)
                        If bd.V_ASISTENCIAS_EXTENDIDA.Any(Function(x) x.IDPERSONA = p.IDPERSONA And fecha >= x.FECHAOCURRENCIA _
                                                              And fecha <= x.FECHAOCURRENCIAFIN And (x.ULTIMOESTADO = "PROPUESTA" Or x.ULTIMOESTADO = "ACEPTADA" Or x.ULTIMOESTADO = "VISTO BUENO") And x.TIPOINCIDENCIA <> "IGNORAR") And Not fiest Then

                            ' The Any check above guarantees First finds a record, but there is no
                            ' ordering, so when several qualifying records cover the date,
                            ' whichever the query returns first colors the cell. The incidence
                            ' lookup that follows throws if the record's incidence id has no row.
                            Dim asistenciaDia As V_ASISTENCIAS_EXTENDIDA = (From x In bd.V_ASISTENCIAS_EXTENDIDA Where x.IDPERSONA = p.IDPERSONA And fecha >= x.FECHAOCURRENCIA _
                                                                     And fecha <= x.FECHAOCURRENCIAFIN And (x.ULTIMOESTADO = "PROPUESTA" Or x.ULTIMOESTADO = "ACEPTADA" Or x.ULTIMOESTADO = "VISTO BUENO") And x.TIPOINCIDENCIA <> "IGNORAR").First
                            Dim inci As INCIDENCIASCONTROLHORARIO = (From x In bd.INCIDENCIASCONTROLHORARIO Where x.IDINCIDENCIA = asistenciaDia.IDINCIDENCIACONTROLHORARIO).First

                            ' Grey is the default; the keyword checks below run in sequence, and
                            ' each later match overwrites an earlier one, so a description
                            ' containing both VACACIONES and COMP ends green.
                            wbk.Worksheets(0).Cells((fila - 1), 2 + i).Fill.BackgroundColor = ColorGris

                            If inci.DESCRIPCION.Contains("VACACIONES") Then
                                wbk.Worksheets(0).Cells((fila - 1), 2 + i).Fill.BackgroundColor = ColorAmarillo
                            End If
                            If inci.DESCRIPCION.Contains("COMP") Then
                                wbk.Worksheets(0).Cells((fila - 1), 2 + i).Fill.BackgroundColor = ColorVerde
                            End If
                            ' Substring(2) takes everything after the first two characters of
                            ' CODIGO, so only a code made of two characters followed by CFAU
                            ' matches.
                            If inci.DESCRIPCION.Contains("CONCI") OrElse inci.DESCRIPCION.Contains("CONC-FAM INASISTENCIA") OrElse inci.CODIGO.Substring(2) = "CFAU" Then
                                wbk.Worksheets(0).Cells((fila - 1), 2 + i).Fill.BackgroundColor = ColorOcre
                            End If
                            If inci.DESCRIPCION.Contains("ASUNTOS PARTICULARES") Then
                                wbk.Worksheets(0).Cells((fila - 1), 2 + i).Fill.BackgroundColor = ColorAzul
                            End If
                            If inci.DESCRIPCION.Contains("MATER") OrElse inci.DESCRIPCION.Contains("LACTA") Then
                                wbk.Worksheets(0).Cells((fila - 1), 2 + i).Fill.BackgroundColor = ColorAzul
                            End If
                            ' The record's state adds a black hatch over the fill color: diagonal
                            ' for PROPUESTA, vertical for VISTO BUENO, and none for ACEPTADA.
                            If asistenciaDia.ULTIMOESTADO = "PROPUESTA" Then
                                wbk.Worksheets(0).Cells((fila - 1), 2 + i).Fill.PatternType = DevExpress.Spreadsheet.PatternType.LightUp
                                wbk.Worksheets(0).Cells((fila - 1), 2 + i).Fill.PatternColor = Color.Black
                            End If
                            If asistenciaDia.ULTIMOESTADO = "VISTO BUENO" Then
                                wbk.Worksheets(0).Cells((fila - 1), 2 + i).Fill.PatternType = DevExpress.Spreadsheet.PatternType.LightVertical
                                wbk.Worksheets(0).Cells((fila - 1), 2 + i).Fill.PatternColor = Color.Black
                            End If
                            ' Column B counts only working days that have a qualifying record, not
                            ' every day in the range.
                            numeroDiasAsistencia += 1
                        End If
                        wbk.Worksheets(0).Cells((fila - 1), 2 + i).Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center
                    Next
                    wbk.Worksheets(0).Cells("B" & fila.ToString.Trim).Value = numeroDiasAsistencia
                    fila += 1

                Next
            Next


            ' Only the first worksheet is edited, and the whole workbook is returned as Xlsx
            ' bytes.
            Return wbk.SaveDocument(DevExpress.Spreadsheet.DocumentFormat.Xlsx)

        Catch exc As Exception
            ' Any failure is rethrown as a plain Exception whose message holds the original
            ' message, the stack trace, the inner message when present, and sCadena. The original
            ' exception object is not attached, so callers see only its text.
            If exc.InnerException Is Nothing Then
                Throw New Exception(exc.Message & vbCrLf & "ERROR:" & exc.StackTrace & vbCrLf & "  " & sCadena)
            Else
                Throw New Exception(exc.Message & vbCrLf & "ERROR:" & exc.StackTrace & vbCrLf & exc.InnerException.Message & vbCrLf & "  " & sCadena)
            End If
        End Try

    End Function

End Class
