' Stand-in for DevExpress.Xpf.Core's DXSplashScreen (the commercial WPF splash screen), for WPF's
' System.Windows.WindowStartupLocation and for tsWPF.SplashScreenJalberen (the maker's splash
' window). WPF does not exist under Mono, so nothing here shows a window: DXSplashScreen only
' remembers whether it is shown and the last state given to it. Only what
' GeneraXHTMLPicadasEF.Generar calls, written from that caller.

Namespace System.Windows
    Public Enum WindowStartupLocation
        Manual
        CenterScreen
        CenterOwner
    End Enum
End Namespace

Namespace DevExpress.Xpf.Core

    Public Enum SplashScreenClosingMode
        [Default]
    End Enum

    Public NotInheritable Class DXSplashScreen
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property IsActive As Boolean
        ' The last value given to SetState, as text.
        Public Shared ReadOnly Property State As String

        Public Shared Sub Show(Of T)(startupLocation As System.Windows.WindowStartupLocation, Optional owner As Object = Nothing,
                                    Optional closingMode As SplashScreenClosingMode = SplashScreenClosingMode.Default)
            _IsActive = True
            _State = ""
        End Sub

        Public Shared Sub SetState(state As Object)
            _State = If(state Is Nothing, "", state.ToString())
        End Sub

        Public Shared Sub Close()
            _IsActive = False
        End Sub
    End Class

End Namespace

Namespace tsWPF
    ' The maker's splash window; nothing of it is rebuilt.
    Public Class SplashScreenJalberen
    End Class
End Namespace
