Imports System.Runtime.InteropServices

''' <summary>
''' Makes the process DPI aware on Windows (user32's SetProcessDPIAware); elsewhere it does nothing.
''' </summary>
Public Class DPIAwareness

    <DllImport("user32.dll")>
    Private Shared Function SetProcessDPIAware() As Boolean
    End Function

    Public Shared Sub SetDpiAwareness()
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return
        Try
            SetProcessDPIAware()
        Catch ex As Exception
        End Try
    End Sub

End Class
