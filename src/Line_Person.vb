''' <summary>
''' Cached send state per person: LINE token, last scan time, send flag.
''' </summary>
Public Class Line_Person
    Public LastTime As Date = Date.Now
    Public UID As String = ""
    Public CKSendTime As Boolean = False
End Class
