' Stands in for the Windows firewall's policy object (COM "HNetCfg.FwPolicy2"), part of the host
' system: Rules lists the rules that the netsh stand-in (stubs/bin/netsh) has added, one line of
' "add rule" arguments each in the file named by TELREVEX_FIREWALL_RULES (else firewall-rules.txt in
' the working directory). Visual Basic's CreateObject finds it by its ProgId.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace HNetCfg

    <ProgId("HNetCfg.FwPolicy2")>
    Public Class FwPolicy2

        Public ReadOnly Property Rules As List(Of FwRule)
            Get
                Dim lstrFile = If(Environment.GetEnvironmentVariable("TELREVEX_FIREWALL_RULES"), "firewall-rules.txt")
                If Not File.Exists(lstrFile) Then Return New List(Of FwRule)
                Return File.ReadAllLines(lstrFile).Where(Function(l) l.Trim() <> "").Select(Function(l) New FwRule(l)).ToList()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One rule from netsh's key=value arguments: dir=in|out, protocol=TCP|UDP|any, action=allow|block,
    ''' localport=…, enable=yes|no (yes when not given).
    ''' </summary>
    Public Class FwRule
        Public ReadOnly Property Enabled As Boolean = True
        ''' <summary>1 inbound, 2 outbound.</summary>
        Public ReadOnly Property Direction As Integer = 1
        ''' <summary>6 TCP, 17 UDP, 256 any.</summary>
        Public ReadOnly Property Protocol As Integer = 256
        ''' <summary>1 allow, 0 block.</summary>
        Public ReadOnly Property Action As Integer = 1
        ''' <summary>"*" for all ports.</summary>
        Public ReadOnly Property LocalPorts As String = "*"

        Public Sub New(lstrArguments As String)
            For Each lstrPair In lstrArguments.Split(" "c).Where(Function(p) p.Contains("="))
                Dim lstrValue = lstrPair.Substring(lstrPair.IndexOf("="c) + 1)
                Select Case lstrPair.Substring(0, lstrPair.IndexOf("="c)).ToLowerInvariant()
                    Case "enable" : Enabled = Not lstrValue.Equals("no", StringComparison.OrdinalIgnoreCase)
                    Case "dir" : Direction = If(lstrValue.Equals("out", StringComparison.OrdinalIgnoreCase), 2, 1)
                    Case "protocol" : Protocol = If(lstrValue.Equals("TCP", StringComparison.OrdinalIgnoreCase), 6, If(lstrValue.Equals("UDP", StringComparison.OrdinalIgnoreCase), 17, 256))
                    Case "action" : Action = If(lstrValue.Equals("block", StringComparison.OrdinalIgnoreCase), 0, 1)
                    Case "localport" : LocalPorts = If(lstrValue.Equals("any", StringComparison.OrdinalIgnoreCase), "*", lstrValue)
                End Select
            Next
        End Sub
    End Class

End Namespace
