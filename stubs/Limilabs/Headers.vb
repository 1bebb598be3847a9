' Stands in for Limilabs Mail.dll (over MailKit/MimeKit): mail addresses.
Imports MimeKit

Namespace Limilabs.Mail.Headers

    Public Enum HeaderRenderMode
        [Default]
        HidePrefix
    End Enum

    ''' <summary>An address in a To/Cc list; always a MailBox here (groups are flattened).</summary>
    Public MustInherit Class MailAddress
        Public Property Name As String

        ''' <summary>"Name &lt;address&gt;" when a name is set, else the address (both modes).</summary>
        Public MustOverride Function Render(Optional mode As HeaderRenderMode = HeaderRenderMode.Default) As String

        Friend MustOverride Function ToMimeKit() As MailboxAddress

        Friend Shared Function FromMimeKit(mailbox As MailboxAddress) As MailBox
            Return New MailBox(mailbox.Address, If(String.IsNullOrEmpty(mailbox.Name), Nothing, mailbox.Name))
        End Function
    End Class

    Public Class MailBox
        Inherits MailAddress

        Public Property Address As String

        Public Sub New(address As String)
            Me.Address = address
        End Sub

        Public Sub New(address As String, name As String)
            Me.Address = address
            Me.Name = name
        End Sub

        Public Overrides Function Render(Optional mode As HeaderRenderMode = HeaderRenderMode.Default) As String
            If String.IsNullOrEmpty(Name) Then Return Address
            Return Name & " <" & Address & ">"
        End Function

        ''' <summary>An address text of the form "Name &lt;addr&gt;" is parsed; otherwise it is taken as the address.</summary>
        Friend Overrides Function ToMimeKit() As MailboxAddress
            Dim parsed As MailboxAddress = Nothing
            If Address IsNot Nothing AndAlso Address.Contains("<") AndAlso MailboxAddress.TryParse(Address, parsed) Then
                If Not String.IsNullOrEmpty(Name) Then parsed.Name = Name
                Return parsed
            End If
            Return New MailboxAddress(If(Name, ""), Address)
        End Function
    End Class

End Namespace
