' Holds a trial check's outcome fields; Message starts as an empty string rather than Nothing.
Imports Microsoft.Win32

Public Class TrialResult
    Public Property Allowed As Boolean
    Public Property IsTrial As Boolean
    Public Property Remaining As TimeSpan
    Public Property Message As String = ""
End Class
