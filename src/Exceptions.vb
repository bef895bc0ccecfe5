' Two exception types, each carrying an optional log message that stays Nothing unless the thrower
' sets it.
Imports J2BasePI

Public Class ZalletoException
    Inherits Exception

    Public Property LogMessage As J2BasePI.LogMessageEventArgs = Nothing
End Class

Public Class CambiumException
    Inherits Exception

    Public Property LogMessage As J2BasePI.LogMessageEventArgs = Nothing
End Class
