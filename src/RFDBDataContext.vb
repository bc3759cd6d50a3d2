''' <summary>
''' The RightFax database. Its tables (groups, users) are reached through SqlHelper, so nothing
''' is mapped here.
''' </summary>
<Database(Name:="RightFax")>
Public Class RFDBDataContext
    Inherits DataContext

    Public Sub New(ByVal connection As String)
        MyBase.New(connection)
    End Sub
End Class
