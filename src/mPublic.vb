Public Class mPublic
    Public SchnellBeenden As Boolean = False

End Class
