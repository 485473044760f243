''' <summary>
''' Lists languages; NotSet (-1) means none chosen, others count up from 0.
''' </summary>
Public Enum Languages
    NotSet = -1
    English = 0
    French
    Spanish
    German
    Portuguese
    Chinese
    Dutch
    Japanese
    Norwegian
    Arabic
End Enum
