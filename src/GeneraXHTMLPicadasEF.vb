' Holds the state of a generator built around a PLANTILLAS template: the constructor stores only
' the template, and every other field starts as zero, empty, False, a new list or Nothing until
' other members of the class fill it.
Imports bdParlamento
Imports tsl5

Partial Public Class GeneraXHTMLPicadasEF

    ''' <summary>
    ''' Not set by the constructor, so it stays Nothing until another member assigns it.
    ''' </summary>
    Private bd As parlamentoEntities
    ''' <summary>
    ''' lp and pl are Friend, so code in the same assembly can read or replace them directly.
    ''' </summary>
    Friend lp As List(Of PERSONAS)
    Friend pl As PLANTILLAS
    Dim Inci As String
    Dim Nivel As String
    Dim Dep As String

    ''' <summary>
    ''' Each TimeSpan field below starts from HoraCero, a zero duration; TimeSpan is a value type,
    ''' so each field holds its own copy and changing one never changes another.
    ''' </summary>
    Dim HoraCero As TimeSpan = TimeSpan.Zero
    Dim Horatrata As TimeSpan = HoraCero
    Dim Horatrat As TimeSpan = HoraCero
    Dim Htrata As TimeSpan = HoraCero
    Dim Htrat As TimeSpan = HoraCero
    Dim Horabonta As TimeSpan = HoraCero
    Dim Horabont As TimeSpan = HoraCero
    Dim Horanonta As TimeSpan = HoraCero
    Dim Horanont As TimeSpan = HoraCero
    Dim Horabonguata As TimeSpan = HoraCero
    Dim Horabonguat As TimeSpan = HoraCero
    Dim Horascursot As TimeSpan = HoraCero
    Dim Horaincta As TimeSpan = HoraCero
    Dim Horainasis As TimeSpan = HoraCero
    Dim Horainasist As TimeSpan = HoraCero
    Dim Horainct As TimeSpan = HoraCero
    Dim Htratata As TimeSpan = HoraCero
    Dim Htratat As TimeSpan = HoraCero
    Dim Difta As TimeSpan = HoraCero
    Dim Dift As TimeSpan = HoraCero
    Dim Htratacta As TimeSpan = HoraCero
    Dim Htratact As TimeSpan = HoraCero
    Dim Htratactoa As TimeSpan = HoraCero
    Dim Htratacto As TimeSpan = HoraCero
    Dim Htra As TimeSpan = HoraCero
    Dim Htratcto As TimeSpan = HoraCero
    Dim Saldoa As TimeSpan = HoraCero
    Dim Dif As TimeSpan = HoraCero
    Dim Hora As TimeSpan = HoraCero
    Dim Horabon As TimeSpan = HoraCero
    Dim Horabongua As TimeSpan = HoraCero
    Dim Horainc As TimeSpan = HoraCero
    Dim Htratar As TimeSpan = HoraCero
    Dim Horatra As TimeSpan = HoraCero
    Dim HOR As TimeSpan = HoraCero
    Dim Htratarco As TimeSpan = HoraCero
    Dim Htratinc As TimeSpan = HoraCero
    Dim Htratarc As TimeSpan = HoraCero
    Dim Horafintar As TimeSpan = HoraCero
    Dim Horasextracom As TimeSpan = HoraCero
    Dim Horasextragua As TimeSpan = HoraCero
    Dim Horascurso As TimeSpan = HoraCero
    Dim Horasext As TimeSpan = HoraCero
    Dim Hfinaltar As TimeSpan = HoraCero
    ''' <summary>
    ''' Created at construction and safe to add to at once, unlike ParametrosBloques and
    ''' ListaFechaPIAS, which start as Nothing and must be assigned before use.
    ''' </summary>
    Dim BloquesPlantilla As New List(Of BloquesXHTML)
    Dim ParametrosBloques As List(Of ParametroXHTML)
    Dim ParametroUnoaUno As ParametroXHTML
    ''' <summary>
    ''' Both flags start False for each new instance.
    ''' </summary>
    Dim Inicio As Boolean = False
    Dim Primera As Boolean = False
    Dim Hde As String = ""
    Dim Turno As String = ""
    Dim Maota As String = ""
    Dim Horario As HORARIOSPERSONAS
    Dim DescripcionHorasExtra As String = ""
    Dim ListadoDePicadas As New ListadoPicadasEntreFechas()
    Dim LisDep As New List(Of Departamento)
    Dim Departamento As Departamento
    Dim PersonaDepar As PersonaCH
    Dim ListaPersonasDepar As New List(Of PersonaCH)
    Dim ListaFechaPIAS As List(Of FechaTurno)
    Dim PerFechaTurno As FechaTurno
    Dim LisPicAsi As New List(Of PicadaAsistencia)
    Dim PicAsi As PicadaAsistencia

    ''' <summary>
    ''' Plantilla is stored as given, with no check for Nothing.
    ''' </summary>
    Public Sub New(Plantilla As PLANTILLAS)
        pl = Plantilla
    End Sub

End Class
