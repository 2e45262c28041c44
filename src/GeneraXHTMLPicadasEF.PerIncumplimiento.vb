' Adds nothing to GeneraXHTMLPicadasEF and defines a small class, visible only inside this
' assembly, that pairs two text values: a name and a time.
Imports System.Web.UI
Imports bd = bdParlamento.EntidadParlamento
Imports System.Web.HttpUtility
Imports bdParlamento
Imports DevExpress.Pdf
Imports tsMAPI.Outlook
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Data.Objects.DataClasses
Imports System.Runtime.CompilerServices
Imports tsWPF
Imports System.Windows
Imports System.Windows.Controls
Partial Public Class GeneraXHTMLPicadasEF
End Class

Friend Class PerIncumplimiento

    Public Property Nombre As String
    ''' <summary>
    ''' The time is stored as plain text, so nothing here checks, parses or formats it.
    ''' </summary>
    Public Property Tiempo As String
End Class
