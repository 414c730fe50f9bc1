''' <summary>
''' Class that exposes one public, untyped field named CallingForm for callers to set.
''' </summary>
Public Class fm_RunLogDisplay
    Public CallingForm As Object

End Class
