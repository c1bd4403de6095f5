Imports System.IO.Ports
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Runtime.Intrinsics
Imports System.Runtime.Intrinsics.X86
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports AutoUpdaterDotNET
Imports TelreVex.FSUIPC
Imports Microsoft.FlightSimulator.SimConnect
Imports NAudio.Wave
Imports SharpDX.DirectInput

Partial Public Class frmMain

    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Private fields can be reached only from this class. Friend fields can be read and set by
    ''' other code in the same assembly, so making one Private cuts off that access.
    ''' </summary>
    Private WithEvents GroupBox3 As GroupBox
    ''' <summary>
    ''' WithEvents lets Handles clauses attach to each control held here, and assigning a different
    ''' control to one of these fields moves those handlers from the old control to the new one.
    ''' </summary>
    Private WithEvents lblSimBriefDestinationName As Label
    Private WithEvents lblSimBriefCruiseAltitude As Label
    Private WithEvents lblSimBriefOrigin As Label
    Private WithEvents Label40 As Label
    Private WithEvents GroupBox4 As GroupBox
    Private WithEvents Label42 As Label
    Private WithEvents Label44 As Label
    Private WithEvents Label31 As Label
    Private WithEvents lblSimBriefDestination As Label
    Private WithEvents lblSimBriefFlight As Label
    Private WithEvents lblSimBriefArrivalTime As Label
    Private WithEvents lblSimBriefDepartureName As Label
    Private WithEvents lblSimBriefFlightTime As Label
    Private WithEvents Label19 As Label
    Private WithEvents Label25 As Label
    Private WithEvents Label24 As Label
    ''' <summary>
    ''' Each of these fields holds Nothing until a control is assigned to it, so reading a Text
    ''' property before the form's setup code runs throws a NullReferenceException.
    ''' </summary>
    Private WithEvents Label23 As Label
    Private WithEvents Label21 As Label
    Private WithEvents Label26 As Label
    Private WithEvents Label27 As Label
    Private WithEvents lblSimBriefAirline As Label
    Private WithEvents Label28 As Label
    Private WithEvents Label30 As Label
    Private WithEvents lblSmokingSign As Label
    Private WithEvents lblSeatbeltSign As Label
    Private WithEvents Label33 As Label
    Private WithEvents lblTurbulence As Label
    Private WithEvents Label29 As Label
    Private WithEvents lblAircraftVersion As Label
    ''' <summary>
    ''' Visual Basic wraps every WithEvents field in a property, so each read or write of these
    ''' names runs a getter or setter rather than touching the field directly.
    ''' </summary>
    Private WithEvents lblGSXPro As Label
End Class
