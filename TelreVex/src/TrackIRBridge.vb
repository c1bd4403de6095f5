' Declares native bindings to a head-tracking client library, plus the record layout it exchanges.
Imports System.Runtime.InteropServices

Module TrackIRBridge

    ''' <summary>
    ''' Sequential layout with Pack 1 gives nine Shorts in 18 bytes with no padding; field order
    ''' must match the native record.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure TRACKIRDATA
        Public wRoll As Short
        Public wPitch As Short
        Public wYaw As Short
        Public mX As Short
        Public mY As Short
        Public mZ As Short
        Public wDeltaRawViewX As Short
        Public wDeltaRawViewY As Short
        Public wDeltaRawViewZ As Short
    End Structure

    ''' <summary>
    ''' The library is resolved at the first call, which throws DllNotFoundException if it is
    ''' absent.
    ''' </summary>
    <DllImport("NPClient64.dll", CallingConvention:=CallingConvention.StdCall)>
    Public Function NP_RequestData(ByVal dataFields As Short) As Integer
    End Function

    <DllImport("NPClient64.dll", CallingConvention:=CallingConvention.StdCall)>
    Public Function NP_RegisterWindow(ByVal hWnd As IntPtr) As Integer
    End Function

    <DllImport("NPClient64.dll", CallingConvention:=CallingConvention.StdCall)>
    Public Function NP_StopData() As Integer
    End Function

    ''' <summary>
    ''' Allocates Marshal.SizeOf(data) bytes (18), copies the structure into them, and frees them in
    ''' Finally even if the copy throws.
    ''' </summary>
    Public Sub SendTrackIRData(data As TRACKIRDATA)
        Dim lptrData As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(data))
        Try
            Marshal.StructureToPtr(data, lptrData, False)
        Finally
            Marshal.FreeHGlobal(lptrData)
        End Try
    End Sub

End Module
