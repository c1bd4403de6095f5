' Derives a machine identifier by hashing the registry MachineGuid, trimmed, upper-cased and
' prefixed with a fixed label, into an uppercase SHA-256 hex string.
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Public NotInheritable Class HardwareFingerprint

    Private Sub New()
    End Sub

    Public Shared Function GetHardwareID() As String
        Dim machineGuid = GetMachineGuid()

        If String.IsNullOrWhiteSpace(machineGuid) Then
            Throw New InvalidOperationException("Unable to determine hardware ID.")
        End If

        ' Trimming and upper-casing make one GUID hash the same regardless of whitespace or letter
        ' case.
        Dim payload = "TelreVex-License-v1|" & machineGuid.Trim().ToUpperInvariant()
        Using sha = SHA256.Create()
            Dim hash = sha.ComputeHash(Encoding.UTF8.GetBytes(payload))

            ' BitConverter gives pairs like "3F-A0", so dropping dashes leaves 64 hex characters.
            Return BitConverter.ToString(hash).Replace("-", "")
        End Using
    End Function

    Private Shared Function GetMachineGuid() As String
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
            If key Is Nothing Then
                Return String.Empty
            End If

            Return Convert.ToString(key.GetValue("MachineGuid"))
        End Using
    End Function

End Class
