' Re-signs each forwarded request before it leaves the router. ProcessMessage passes the envelope
' to PrependSignatureAndAppendToken. That function finds the actorless wsse:Security header, loads
' a certificate from the local machine's personal store, computes a message signature with it, and
' inserts the ds:Signature element and the certificate's token XML directly into that header.
' PrependEncryptionAndAppendToken uses the same header lookup and insertion rules for data
' encrypted with a username token, inserting a reference list instead of a signature.
Imports Microsoft.Web.Services2
Imports Microsoft.Web.Services2.Security
Imports System.Xml
Imports Microsoft.Web.Services2.Security.Tokens
Imports Microsoft.Web.Services2.Security.X509
Imports System.Convert

Public Class SWMOutputFilter : Inherits SoapOutputFilter

    Public Sub New()
        MyBase.New()

    End Sub

    Public Overrides Sub ProcessMessage(ByVal envelope As SoapEnvelope)
        ' The function edits the envelope's XML in place and returns the same object, so the
        ' changes reach the caller even though this assignment only rebinds the local parameter.
        envelope = PrependSignatureAndAppendToken(envelope)
    End Sub

    Private Function PrependSignatureAndAppendToken(ByVal env As SoapEnvelope) As SoapEnvelope
        Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(env.NameTable)
        Dim secElement As XmlElement
        Dim docElmt As XmlNode
        Dim nodelist As XmlNodeList
        Dim myCert As X509Certificate
        Dim myToken As X509SecurityToken
        Dim mySig As MessageSignature
        Dim mySecurityHeader As New Security()
        Dim sigElement As XmlElement

        nsmgr.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
        nsmgr.AddNamespace("xenc", "http://www.w3.org/2001/04/xmlenc#")
        nsmgr.AddNamespace("wsse", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")
        nsmgr.AddNamespace("wsu", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")
        nsmgr.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")

        nodelist = env.Header.SelectNodes("./wsse:Security", nsmgr)

        ' Only the first Security header decides: with no soap:actor it becomes the target,
        ' otherwise an exception is thrown without looking at later headers. If there is no
        ' Security header, secElement stays Nothing.
        For Each docElmt In nodelist
            If docElmt.SelectSingleNode("./@soap:actor", nsmgr) Is Nothing Then
                secElement = docElmt
                Exit For
            Else
                Throw New Exception("No Actorless Attribute for the Ultimate Receiver")
            End If
        Next

        'Load the Private Key
        Dim cs As X509CertificateStore = X509CertificateStore.LocalMachineStore("My")
        ' The store is opened for reading only. The Base64 text is decoded to key identifier
        ' bytes, and the first certificate found is used, so an empty result makes the (0) index
        ' fail.
        cs.OpenRead()
        myCert = cs.FindCertificateByKeyIdentifier(FromBase64String("gBfo0147lM6cKnTbbMSuMVvmFY4="))(0)
        cs.Close()

        'Load Shasta SecurityToken into Security
        myToken = New X509SecurityToken(myCert)
        ' This Security object only serves as a container for building the signature and is never
        ' attached to the envelope, which is why the signature and token XML are inserted by hand
        ' below.
        mySecurityHeader.Tokens.Add(myToken)

        'Add Signature to Security
        mySig = New MessageSignature(myToken)
        ' OwnerElement, Container and Document are all set before ComputeSignature, so the
        ' signature is computed over this envelope with the existing header as its owner.
        mySig.OwnerElement = secElement
        mySig.Container = mySecurityHeader
        mySig.Document = env
        mySig.ComputeSignature()

        sigElement = mySig.Signature.GetXml(env)

        ' Append the signature to the header
        Dim mySigToken As XmlElement
        mySigToken = mySig.SigningToken.GetXml(env)

        ' WS-Security 1.2
        docElmt = secElement.SelectSingleNode("./xenc:* | ./ds:*", nsmgr)
        ' The signature goes before the first xenc or ds child of the header; if there is none,
        ' docElmt is Nothing and InsertBefore appends it at the end.
        secElement.InsertBefore(sigElement, docElmt)

        ' Forth.  Check to see if we have an xenc element or SecurityToken
        ' We will assume that we need to insert the SecurityToken at the top
        ' of all the other xenc elements.
        nodelist = secElement.SelectNodes("./wsse:*", nsmgr)
        ' Example: a header holding only EncryptedKey becomes Signature, EncryptedKey after the
        ' insert above; with no wsse child, the token then lands before Signature. A header with
        ' UsernameToken then EncryptedKey ends as UsernameToken, token, Signature, EncryptedKey.
        If nodelist.Count = 0 Then
            docElmt = secElement.SelectSingleNode("./xenc:* | ./ds:*", nsmgr)
            secElement.InsertBefore(mySigToken, docElmt)
        Else
            secElement.InsertAfter(mySigToken, nodelist(nodelist.Count - 1))
        End If

        Return env

    End Function

    Private Function PrependEncryptionAndAppendToken(ByVal env As SoapEnvelope) As SoapEnvelope

        Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(env.NameTable)
        Dim secElement As XmlElement
        Dim docElmt As XmlNode
        Dim nodeList As XmlNodeList
        Dim myToken As UsernameToken
        Dim myEncryptedData As EncryptedData
        Dim mySecurityHeader As New Security()
        Dim encElement As XmlElement
        Dim refList As New Microsoft.Web.Services2.Security.ReferenceList()

        ' Create our SecurityToken
        myToken = New UsernameToken("ABC", "DEF", PasswordOption.SendHashed)

        'Begin First Section:  Selecting the Nodes that needs translation
        nsmgr.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
        nsmgr.AddNamespace("xenc", "http://www.w3.org/2001/04/xmlenc#")
        nsmgr.AddNamespace("wsse", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")
        nsmgr.AddNamespace("wsu", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")
        nsmgr.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")

        nodelist = env.Header.SelectNodes("./wsse:Security", nsmgr)
        For Each docElmt In nodelist
            If docElmt.SelectSingleNode("./@soap:actor", nsmgr) Is Nothing Then
                secElement = docElmt
                Exit For
            Else
                Throw New Exception("No Actorless Attribute for the Ultimate Receiver")
            End If
        Next

        'Load Token into Security


        mySecurityHeader.Tokens.Add(myToken)
        myEncryptedData = New EncryptedData(myToken)

        myEncryptedData.Container = mySecurityHeader
        ' After Encrypt, the Id of each EncryptedData element found in the body goes into the
        ' reference list. The list is inserted before the first xenc or ds child of the header,
        ' and the token is placed by the same rule as the signing token.
        myEncryptedData.Encrypt(env)

        'Save the SoapEnvelopeID of everything that was just encrypted into a Refer List
        nodelist = env.Body.GetElementsByTagName( _
          "EncryptedData", _
          "http://www.w3.org/2001/04/xmlenc#")
        For Each docElmt In nodelist
            refList.Add(docElmt.Attributes("Id").Value)
        Next

        encElement = refList.GetXml(env)

        ' Append the signature to the header
        Dim myEncToken As XmlElement
        myEncToken = myEncryptedData.SecurityToken.GetXml(env)

        ' WS-Security 1.2
        docElmt = secElement.SelectSingleNode("./xenc:* | ./ds:*", nsmgr)
        secElement.InsertBefore(encElement, docElmt)

        ' Forth.  Check to see if we have an xenc element or SecurityToken
        ' We will assume that we need to insert the SecurityToken at the top
        ' of all the other xenc elements.
        nodelist = secElement.SelectNodes("./wsse:*", nsmgr)
        If nodelist.Count = 0 Then
            docElmt = secElement.SelectSingleNode("./xenc:* | ./ds:*", nsmgr)
            secElement.InsertBefore(myEncToken, docElmt)
        Else
            secElement.InsertAfter(myEncToken, nodelist(nodelist.Count - 1))
        End If

        Return env

    End Function

End Class
