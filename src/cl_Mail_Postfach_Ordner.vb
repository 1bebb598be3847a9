''' <summary>
''' A mail folder of an account, with its sort position and filter entries.
''' </summary>
Public Class cl_Mail_Postfach_Ordner

    Public Property ID As Integer
    Public Property Bezeichnung As String
    Public Property Sort As Integer

    Public Property E_Mail_Filter As cl_Mail_Postfach_Ordner_FilterAdressen()

End Class
