''' <summary>
''' Four integer-backed status values numbered 0 to 3, from active through disconnected and stale to
''' turned off.
''' </summary>
Public Enum StatusType As Integer
    Active = 0
    Disconnected = 1
    Stale = 2
    TurnedOff = 3
End Enum
