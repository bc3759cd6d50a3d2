''' <summary>
''' Held by Emailer as a field; nothing in this service calls a member of it.
''' </summary>
Public Class QSEncrypt
End Class
