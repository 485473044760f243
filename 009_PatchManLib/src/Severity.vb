''' <summary>
''' Three severity levels, Critical, Important and Medium, with the values 0, 1 and 2.
''' </summary>
Public Enum Severity
    Critical
    Important
    Medium
End Enum
