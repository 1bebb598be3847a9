' Stands in for Limilabs Mail.dll (over MailKit/MimeKit): what the IMAP, POP3 and SMTP clients share.
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports MailKit
Imports MailKit.Security

Namespace Limilabs.Client

    Public Class ServerCertificateValidateEventArgs
        Inherits EventArgs

        Public ReadOnly Property Certificate As X509Certificate
        Public ReadOnly Property Chain As X509Chain
        Public ReadOnly Property SslPolicyErrors As SslPolicyErrors
        ''' <summary>Preset to "no errors"; a handler may change it.</summary>
        Public Property IsValid As Boolean

        Friend Sub New(certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors)
            Me.Certificate = certificate
            Me.Chain = chain
            SslPolicyErrors = errors
            IsValid = (errors = SslPolicyErrors.None)
        End Sub
    End Class

    ''' <summary>Connect, TLS, login and close over a MailKit service.</summary>
    Public MustInherit Class ClientBase(Of TService As MailService)
        Implements IDisposable

        Protected ReadOnly Service As TService
        Private _host As String
        Private _port As Integer
        Private _disposed As Boolean

        ''' <summary>Raised while a TLS connection checks the server certificate; the connection goes on only if e.IsValid.</summary>
        Public Event ServerCertificateValidate(sender As Object, e As ServerCertificateValidateEventArgs)

        Protected Sub New(service As TService)
            Me.Service = service
            service.ServerCertificateValidationCallback = AddressOf ValidateCertificate
        End Sub

        Private Function ValidateCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) As Boolean
            Dim e As New ServerCertificateValidateEventArgs(certificate, chain, errors)
            RaiseEvent ServerCertificateValidate(Me, e)
            Return e.IsValid
        End Function

        ''' <summary>Plain connection; port 0 is the protocol's default port.</summary>
        Public Sub Connect(host As String, Optional port As Integer = 0)
            Open(host, port, SecureSocketOptions.None)
        End Sub

        ''' <summary>TLS from the start; port 0 is the protocol's default SSL port.</summary>
        Public Sub ConnectSSL(host As String, Optional port As Integer = 0)
            Open(host, port, SecureSocketOptions.SslOnConnect)
        End Sub

        ''' <summary>MailKit cannot upgrade an open connection: reconnects to the same host and port with STARTTLS.
        ''' Does nothing when the connection is already encrypted.</summary>
        Public Sub StartTLS()
            If Service.IsSecure Then Return
            If Service.IsConnected Then Service.Disconnect(True)
            Open(_host, _port, SecureSocketOptions.StartTls)
        End Sub

        Private Sub Open(host As String, port As Integer, options As SecureSocketOptions)
            _host = host
            _port = port
            Service.Connect(host, port, options)
        End Sub

        ''' <summary>Logs in with the best mechanism the server offers; throws when the login fails.</summary>
        Public Overridable Sub UseBestLogin(user As String, password As String)
            Service.Authenticate(user, password)
        End Sub

        ''' <summary>The bytes of a raw message stream, which is closed afterwards.</summary>
        Protected Shared Function ReadToEnd(source As IO.Stream) As Byte()
            Using source
                Using target As New IO.MemoryStream()
                    source.CopyTo(target)
                    Return target.ToArray()
                End Using
            End Using
        End Function

        Public ReadOnly Property Connected As Boolean
            Get
                Return Service.IsConnected
            End Get
        End Property

        Public Sub Close()
            If Service.IsConnected Then Service.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            Try
                Close()
            Catch ex As Exception
                ' the connection is gone anyway
            End Try
            Service.Dispose()
        End Sub
    End Class

End Namespace
