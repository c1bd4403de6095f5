''' <summary>
''' Classifies turbulence from a stream of vertical-acceleration samples. Each Update call appends a
''' sample to a sliding window of twenty. Once the window is full, the max-minus-min spread is
''' compared with on and off thresholds, and CurrentLevel moves at most one step per call. Callers
''' read CurrentLevel after Update; the class has no reset for the window.
''' </summary>
Friend Class TurbulenceDetector
    Private ReadOnly accelHistory As New List(Of Double)
    Private ReadOnly historySize As Integer = 20
    Public Property CurrentLevel As modFunction.TurbulenceLevel = modFunction.TurbulenceLevel.None
    ''' <summary>
    ''' Each OFF threshold sits below its ON threshold, so a spread hovering near one value doesn't
    ''' flip the level back and forth. For example, Light is entered at 0.9 and held until the
    ''' spread falls below 0.5.
    ''' </summary>
    Private Const LIGHT_ON As Double = 0.9
    Private Const MOD_ON As Double = 1.7
    Private Const SEV_ON As Double = 3.0
    Private Const LIGHT_OFF As Double = 0.5
    Private Const MOD_OFF As Double = 1.2
    Private Const SEV_OFF As Double = 2.2
    Public Sub Update(verticalAcceleration As Double)
        ' The sign is kept, so a swing between -1 and +1 shows a spread of 2.
        Dim currentAccel As Double = verticalAcceleration
        accelHistory.Add(currentAccel)
        If accelHistory.Count > historySize Then
            accelHistory.RemoveAt(0)
        End If
        ' Until twenty samples have arrived, the level stays where it was, so the first nineteen
        ' calls never change it.
        If accelHistory.Count < historySize Then Return
        ' Jitter is the spread of acceleration across the window. For example, max 1.4 and min
        ' 0.3 give 1.1, enough to go from None to Light.
        Dim jitter As Double = accelHistory.Max() - accelHistory.Min()
        ' The level moves only one step per call. A steady spread of 3.5 goes from None to Light,
        ' then Moderate, then Severe, over three successive full-window updates.
        Select Case CurrentLevel
            Case modFunction.TurbulenceLevel.None
                If jitter >= LIGHT_ON Then CurrentLevel = modFunction.TurbulenceLevel.Light
            Case modFunction.TurbulenceLevel.Light
                If jitter >= MOD_ON Then
                    CurrentLevel = modFunction.TurbulenceLevel.Moderate
                ElseIf jitter < LIGHT_OFF Then
                    CurrentLevel = modFunction.TurbulenceLevel.None
                End If
            Case modFunction.TurbulenceLevel.Moderate
                If jitter >= SEV_ON Then
                    CurrentLevel = modFunction.TurbulenceLevel.Severe
                ElseIf jitter < MOD_OFF Then
                    CurrentLevel = modFunction.TurbulenceLevel.Light
                End If
            Case modFunction.TurbulenceLevel.Severe
                If jitter < SEV_OFF Then
                    CurrentLevel = modFunction.TurbulenceLevel.Moderate
                End If
        End Select
    End Sub
End Class
