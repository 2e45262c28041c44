Imports System.Configuration
Imports Microsoft.EntityFrameworkCore

Public Enum NivelLogs
    Ninguno
    Debug
End Enum

Public Class Utilidades

    ''' <summary>
    ''' The current user: the host sets it.
    ''' </summary>
    Public Shared Property Usuario As String = Environment.UserName

    ''' <summary>
    ''' The connection string named parlamentoEntities in the running program's .config.
    ''' </summary>
    Public Shared Function ObtieneCBD() As String
        Return ConfigurationManager.ConnectionStrings("parlamentoEntities").ConnectionString
    End Function

    ''' <summary>
    ''' A new context; at NivelLogs.Debug it writes its SQL to the Debug listeners.
    ''' </summary>
    Public Shared Function NuevaConexion(Cadena As String, Nivel As NivelLogs) As parlamentoEntities
        Return New parlamentoEntities(Cadena, Nivel)
    End Function

    ''' <summary>
    ''' The database server's current time.
    ''' </summary>
    Public Shared Function AhoraOracle(bd As parlamentoEntities) As Date
        Dim conexion = bd.Database.GetDbConnection()
        Dim abierta As Boolean = conexion.State = Data.ConnectionState.Open
        If Not abierta Then conexion.Open()
        Try
            Using orden = conexion.CreateCommand()
                orden.CommandText = "SELECT LOCALTIMESTAMP"
                Return CDate(orden.ExecuteScalar())
            End Using
        Finally
            If Not abierta Then conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores the entry, with the time, and saves it.
    ''' </summary>
    Public Shared Sub AñadeLogRest(bd As parlamentoEntities, rest As RegistroActividadRest)
        rest.FechaHora = AhoraOracle(bd)
        bd.Add(rest)
        bd.SaveChanges()
    End Sub

End Class
