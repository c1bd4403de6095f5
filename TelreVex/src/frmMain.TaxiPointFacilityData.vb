' Declares a byte-packed record holding two unsigned integers followed by two single-precision
' floats, nested privately in the main form.
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports Fleck
Imports Microsoft.Extensions.Configuration
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports SharpDX.DirectInput
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Websocket.Client

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sequential layout with Pack 1 keeps the declared field order without padding, so the four
    ''' 4-byte fields occupy exactly 16 bytes when marshaled.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure TaxiPointFacilityData
        Public Type As UInteger
        Public Orientation As UInteger
        Public BiasX As Single
        Public BiasZ As Single
    End Structure

End Class
