' For each person in the list, these functions total the overtime or compensation-day records
' dated within an inclusive start-to-end range. They write each total as text into the person's
' LibreAlfabetico fields, then return the matching records from all persons as one flat list. Both
' functions mutate the passed persons before building the result, and rethrow any failure as a
' plain Exception carrying only the original message.
Imports bdParlamento
Imports System.Data.Objects.SqlClient

Partial Public Class ListadosParlamento


    Public Shared Function ObtieneHorasExtras(ByVal lp As List(Of bdParlamento.PERSONAS),
                                  ByVal FechaInicio As Date,
                                  ByVal FechaFin As Date) As List(Of bdParlamento.HORASEXTRAS)

        Try

            For Each persona As bdParlamento.PERSONAS In lp

                Dim mSumaMinutos As Long = 0
                If persona.HORASEXTRAS.Any(Function(x) x.FECHA >= FechaInicio And x.FECHA <= FechaFin) = True Then

                    ' Sums HORASASUMAR as ticks, so mSumaMinutos holds ticks for the TimeSpan
                    ' below; a null HORASASUMAR in range makes .Value throw.
                    mSumaMinutos = persona.HORASEXTRAS.Where(Function(x) x.FECHA >= FechaInicio And x.FECHA <= FechaFin).Sum(Function(x) x.HORASASUMAR.Value.Ticks)

                End If
                Dim mTotalHE As New TimeSpan(mSumaMinutos)
                If mTotalHE.TotalMinutes < 0 Then
                    ' Hours are the truncated absolute TotalHours and minutes the absolute minute
                    ' component, so -90 minutes gives "-01:30"; PadLeft never truncates, so 100
                    ' hours gives "100:00".
                    persona.LibreAlfabetico1 = "-" & Fix(Math.Abs(mTotalHE.TotalHours)).ToString.PadLeft(2, "0"c) & ":" & Math.Abs(mTotalHE.Minutes).ToString.PadLeft(2, "0"c)
                Else

                    persona.LibreAlfabetico1 = Fix(Math.Abs(mTotalHE.TotalHours)).ToString.PadLeft(2, "0"c) & ":" & Math.Abs(mTotalHE.Minutes).ToString.PadLeft(2, "0"c)
                End If

                ' This second total covers every record of the person regardless of the date
                ' range.
                mTotalHE = New TimeSpan(persona.HORASEXTRAS.Sum(Function(x) x.HORASASUMAR_D))
                If mTotalHE.TotalMinutes < 0 Then
                    persona.LibreAlfabetico2 = "-" & Fix(Math.Abs(mTotalHE.TotalHours)).ToString.PadLeft(2, "0"c) & ":" & Math.Abs(mTotalHE.Minutes).ToString.PadLeft(2, "0"c)
                Else

                    persona.LibreAlfabetico2 = Fix(Math.Abs(mTotalHE.TotalHours)).ToString.PadLeft(2, "0"c) & ":" & Math.Abs(mTotalHE.Minutes).ToString.PadLeft(2, "0"c)
                End If

            Next

            ' Records come from all persons in list order, with both range ends inclusive.
            Dim mHE As List(Of bdParlamento.HORASEXTRAS) = lp.SelectMany(Function(x) x.HORASEXTRAS).Where(Function(x) x.FECHA >= FechaInicio And x.FECHA <= FechaFin).ToList


            Return mHE


        Catch ex As Exception

            Throw New Exception(ex.Message)
        Finally

        End Try


    End Function

    Public Shared Function ObtieneDiasExtras(ByVal lp As List(Of bdParlamento.PERSONAS),
                                  ByVal FechaInicio As Date,
                                  ByVal FechaFin As Date) As List(Of bdParlamento.DIASACOMPENSARPERSONAS)

        Try

            For Each persona As bdParlamento.PERSONAS In lp

                Dim mSuma As Long = 0
                If persona.DIASACOMPENSARPERSONAS.Any(Function(x) x.FECHA >= FechaInicio And x.FECHA <= FechaFin) = True Then

                    ' A null NUMERODIAS on an in-range record makes .Value throw.
                    mSuma = persona.DIASACOMPENSARPERSONAS.Where(Function(x) x.FECHA >= FechaInicio And x.FECHA <= FechaFin).Sum(Function(x) x.NUMERODIAS.Value)

                End If

                ' A person with no records in range gets "0".
                persona.LibreAlfabetico7 = mSuma.ToString


            Next

            Dim mDE As List(Of bdParlamento.DIASACOMPENSARPERSONAS) = lp.SelectMany(Function(x) x.DIASACOMPENSARPERSONAS).Where(Function(x) x.FECHA >= FechaInicio And x.FECHA <= FechaFin).ToList


            Return mDE


        Catch ex As Exception

            Throw New Exception(ex.Message)
        Finally

        End Try


    End Function

End Class
