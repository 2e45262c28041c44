' Builds a template block from a parameter list and appends it to the caller's block list, and
' converts a decimal-hour string into "HH:MM:SS" text. Both methods rethrow any error.
Imports BDParlamento
Imports DevExpress.Docs
Imports tsl5
Partial Public Class GeneraXHTMLPicadasEF

    Private Sub AñadeBloque(BloquesPlantilla As List(Of BloquesXHTML),
                            NombreBloque As String,
                            ParametrosBloques As List(Of ParametroXHTML), IndiceParametros As Integer)

        Dim Bloque As tsl5.BloquesXHTML
        Dim ParamXHTML As tsl5.ParametroXHTML
        Dim ParametrosXHTML() As tsl5.ParametroXHTML
        Dim IndiceBloque As Integer
        Try
            Bloque = New tsl5.BloquesXHTML
            ' ReDim sets the upper bound, so the array has IndiceParametros + 1 slots, and slots
            ' left unfilled stay Nothing.
            ReDim ParametrosXHTML(IndiceParametros)
            Bloque.NombreBloque = NombreBloque
            Bloque.Parametros = ParametrosXHTML


            IndiceBloque = 0
            ' Each parameter is copied into a new tsl5 object, in list order, filling slots from
            ' index 0.
            For Each ParamBloque As ParametroXHTML In ParametrosBloques
                ParamXHTML = New tsl5.ParametroXHTML
                ParamXHTML.Codigo = ParamBloque.Codigo
                ParamXHTML.Valor = ParamBloque.Valor
                Bloque.Parametros(IndiceBloque) = ParamXHTML
                IndiceBloque += 1
            Next
            BloquesPlantilla.Add(Bloque)


        Catch ex As Exception
            ' Only the message is kept, so the original exception type and stack trace are lost.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Private Function Fdah(HoraDecimal As String) As String
        Try
            Dim Horas, Minutos As String
            Dim HoraFinal As String
            Dim Pcentual As Double


            Minutos = "0000"

            If HoraDecimal.Contains(".") Then
                Horas = HoraDecimal.Split(".")(0).PadLeft(2, "0")

                ' The point is swapped for a comma before parsing, and the whole hours are
                ' subtracted to leave the fraction.
                Pcentual = Double.Parse(HoraDecimal.Replace(".", ",")) - Fix(Double.Parse(HoraDecimal.Replace(".", ",")))
                Pcentual = Math.Round(Pcentual * 60 / 100, 2, MidpointRounding.AwayFromZero)

                ' For example, "9.5" gives a fraction of 0.5, then 0.30, then "3000", which
                ' produces "09:30:00".
                Minutos = Math.Round(Pcentual * 100).ToString.PadLeft(2, "0") & "00"
                ' For "9.999" the minutes round to 60, so the hour rolls over to "10:00:00".
                If Minutos = "6000" Then
                    Minutos = "0000"
                    Horas = (Integer.Parse(Horas) + 1).ToString.PadLeft(2, "0")
                End If
            Else

                Horas = HoraDecimal.PadLeft(2, "0")

            End If
            ' The seconds part is always "00".
            HoraFinal = Horas & ":" & Minutos.Substring(0, 2) & ":" & Minutos.Substring(2, 2)

            Return HoraFinal

        Catch ex As Exception
            Throw ex
        End Try

    End Function
End Class
