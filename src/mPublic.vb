''' <summary>
''' Holds the process-wide SchnellBeenden flag, which starts as False and is set by
''' clSYRINEXMail.sSchnellBeenden.
''' </summary>
Public Module mPublic
    Public SchnellBeenden As Boolean = False

End Module
