Imports System.Management
Imports System.Security.Cryptography

''' <summary>
''' Hardware ID of this machine: a hash of the machine's own identifier, shown as five groups of four
''' hex digits.
''' </summary>
Public Class HardwareID

    ''' <summary>
    ''' When set, the ID is made from the system product UUID, which each virtual machine (VMware)
    ''' has of its own, instead of the operating system's machine ID that cloned machines share.
    ''' Shared, so that every HardwareID in the process (the licence verification's too) agrees.
    ''' </summary>
    Public Shared Property EnableVMwareDistinctMode As Boolean = False

    Public ReadOnly Property g_strHWID As String
        Get
            Dim source As String = ""
            If EnableVMwareDistinctMode Then source = ProductUUID()
            If source = "" Then source = MachineID()
            Dim hash As Byte()
            Using sha As SHA256 = SHA256.Create()
                hash = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(source.Trim().ToUpperInvariant()))
            End Using
            Dim hex As String = BitConverter.ToString(hash, 0, 10).Replace("-", "")
            Return String.Join("-", Enumerable.Range(0, 5).Select(Function(i) hex.Substring(i * 4, 4)))
        End Get
    End Property

    Private Shared ReadOnly Property IsWindows As Boolean
        Get
            Return Environment.OSVersion.Platform = PlatformID.Win32NT
        End Get
    End Property

    ''' <summary>
    ''' Windows' MachineGuid, or the machine-id file elsewhere; the machine name when neither is there.
    ''' </summary>
    Private Shared Function MachineID() As String
        Try
            If IsWindows Then
                Dim guid As Object = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Cryptography", "MachineGuid", Nothing)
                If guid IsNot Nothing Then Return guid.ToString()
            Else
                For Each f As String In {"/etc/machine-id", "/var/lib/dbus/machine-id"}
                    If IO.File.Exists(f) Then Return IO.File.ReadAllText(f)
                Next
            End If
        Catch ex As Exception
        End Try
        Return Environment.MachineName
    End Function

    Private Shared Function ProductUUID() As String
        Try
            If IsWindows Then
                Using searcher As New ManagementObjectSearcher("SELECT UUID FROM Win32_ComputerSystemProduct")
                    For Each mo As ManagementObject In searcher.Get()
                        Return mo("UUID").ToString()
                    Next
                End Using
            ElseIf IO.File.Exists("/sys/class/dmi/id/product_uuid") Then
                Return IO.File.ReadAllText("/sys/class/dmi/id/product_uuid")
            End If
        Catch ex As Exception
        End Try
        Return ""
    End Function

End Class
