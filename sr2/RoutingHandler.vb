' Routes incoming SOAP requests only after two checks on their security header: some signature
' must cover the SOAP body, and one such signature must be made by an X.509 token that carries the
' trusted certificate hash.
' ProcessRequestMessage calls VerifySignatureSender, which calls IsMessageSigned first, and then
' either hands the message to the base router or throws a SecurityFault. Requests that pass are
' forwarded through a pipeline whose output filter is SWMOutputFilter.
Imports Microsoft.Web.Services2.Messaging
Imports Microsoft.Web.Services2
Imports Microsoft.Web.Services2.Security
Imports Microsoft.Web.Services2.Security.Tokens

Public Class RoutingHandler
    Inherits SoapHttpRouter
    Protected Overrides Function ProcessRequestMessage(ByVal message As SoapEnvelope) As System.Uri

        ' A failed check throws before the base router is called, so no destination is chosen and
        ' nothing is forwarded.
        If VerifySignatureSender(message.Context) Then
            Return MyBase.ProcessRequestMessage(message)
        Else
            ' If the tokens do not understand, throw a SoapFault with
            ' the MustUnderstand fault code
            Throw New Microsoft.Web.Services2.Security.SecurityFault( _
            "An invalid security token was provided", _
            System.Web.Services.Protocols.SoapException.MustUnderstandFaultCode)
        End If

    End Function

    ' This is used when the SoapHttpRouter needs to forward the request
    Protected Overrides Function CreateForwardRequestPipeline() As Pipeline

        Dim outPipeline As New Pipeline()
        ' Add our custom filters to the pipeline
        outPipeline.OutputFilters.Add(New SWMOutputFilter())
        Return outPipeline

    End Function

    Private Function VerifySignatureSender(ByVal context As SoapContext) As Boolean

        If Not IsMessageSigned(context) Then
            ' Return false as the response is a fault envelope
            Return False
        End If

        Dim sToken As SecurityToken
        For Each sToken In context.Security.Tokens
            If TypeOf sToken Is X509SecurityToken Then
                Dim x509Token As X509SecurityToken = sToken
                ' GetCertHashString gives the certificate's SHA-1 hash as hex. The first X.509
                ' token whose hash equals the trustedCertificateHash appSetting and that signed the
                ' body is enough; with no X.509 token or no match, the loop ends and False is returned.
                If x509Token.Certificate.GetCertHashString = System.Configuration.ConfigurationManager.AppSettings("trustedCertificateHash") AndAlso IsMessageSigned(context, x509Token) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Private Function IsMessageSigned(ByVal context As SoapContext, Optional ByVal signingToken As SecurityToken = Nothing) As Boolean

        Dim sElem As ISecurityElement
        Dim msg As MessageSignature
        For Each sElem In context.Security.Elements
            If TypeOf sElem Is MessageSignature Then
                msg = sElem
                ' The flags are tested with And, so a signature covering the body plus other parts
                ' also counts, while one over headers only does not. Given a token, only its own
                ' signatures count.
                If (msg.SignatureOptions And SignatureOptions.IncludeSoapBody) <> 0 AndAlso (signingToken Is Nothing OrElse msg.SigningToken Is signingToken) Then
                    Return True
                End If
            End If
        Next
        Return False

    End Function
End Class
