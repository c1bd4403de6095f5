Imports System.Text
Imports System.Text.Json

''' <summary>
''' Creates an unsigned license request file for the hardware-bound commercial license.
''' The private signing key stays on the vendor machine.
''' </summary>
Public NotInheritable Class LicenseRequestManager
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Writes license_request.json beside the executable, replacing any earlier request, and
    ''' returns its path. An empty or whitespace name throws ArgumentException.
    ''' </summary>
    Public Shared Function CreateRequest(customerName As String) As String
        If String.IsNullOrWhiteSpace(customerName) Then
            Throw New ArgumentException("Please enter your name.", NameOf(customerName))
        End If

        Dim request As New LicenseRequest With {
            .Product = "TelreVex",
            .RequestVersion = 1,
            .CustomerName = customerName.Trim(),
            .HardwareID = HardwareFingerprint.GetHardwareID(),
            .ComputerName = Environment.MachineName,
            .CreatedUTC = Date.UtcNow
        }

        Dim requestPath As String = IO.Path.Combine(AppContext.BaseDirectory, "license_request.json")
        Dim options As New JsonSerializerOptions With {
            .WriteIndented = True
        }

        ' The file is written as UTF-8 without a byte-order mark.
        IO.File.WriteAllText(requestPath, JsonSerializer.Serialize(request, options), New UTF8Encoding(False))

        Return requestPath
    End Function
End Class

''' <summary>
''' Unsigned request envelope sent to the license administrator.
''' </summary>
Public Class LicenseRequest
    Public Property Product As String = ""
    Public Property RequestVersion As Integer
    Public Property ComputerName As String = ""
    Public Property HardwareID As String = ""
    Public Property CreatedUTC As Date
    Public Property CustomerName As String
    Public Property PaymentEmail As String
End Class
