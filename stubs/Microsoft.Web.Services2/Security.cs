// Stand-in for WSE 2.0's message security (Microsoft.Web.Services2.Security), built on
// System.Security.Cryptography.Xml: the wsse:Security header, signatures, encryption and faults.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;
using System.Web.Services.Protocols;
using System.Xml;
using Microsoft.Web.Services2.Security.Tokens;
using Microsoft.Web.Services2.Security.Utility;
using Microsoft.Web.Services2.Security.X509;
using XmlEncryptedData = System.Security.Cryptography.Xml.EncryptedData;

namespace Microsoft.Web.Services2.Security
{
	public interface ISecurityElement
	{
	}

	[Flags]
	public enum SignatureOptions
	{
		IncludeSoapBody = 1
	}

	public class SecurityFault : SoapException
	{
		public SecurityFault(string message, XmlQualifiedName code) : base(message, code) { }
	}

	public class Security
	{
		private readonly List<SecurityToken> tokens = new List<SecurityToken>();
		private readonly List<ISecurityElement> elements = new List<ISecurityElement>();
		private readonly Timestamp timestamp = new Timestamp();

		public string Actor { get; set; }
		public bool MustUnderstand { get; set; }
		public List<SecurityToken> Tokens { get { return tokens; } }
		public List<ISecurityElement> Elements { get { return elements; } }
		public Timestamp Timestamp { get { return timestamp; } }

		// The wsse:Security element this header was written to or read from.
		internal XmlElement Element { get; private set; }

		// Writes the header with its timestamp and tokens, and encrypts what its EncryptedData ask for.
		internal void Write(SoapEnvelope envelope)
		{
			Element = Ns.Element(envelope, "wsse:Security", Ns.Wsse);
			if (Actor != null) Ns.Set(Element, "soap:actor", Ns.Soap, Actor);
			if (MustUnderstand) Ns.Set(Element, "soap:mustUnderstand", Ns.Soap, "1");
			envelope.Header.AppendChild(Element);
			Element.AppendChild(timestamp.GetXml(envelope));
			foreach (SecurityToken token in tokens) Element.AppendChild(token.GetXml(envelope));
			foreach (EncryptedData data in elements.OfType<EncryptedData>())
			{
				data.Container = this;
				data.Encrypt(envelope);
			}
		}

		internal void Sign(SoapEnvelope envelope)
		{
			foreach (MessageSignature signature in elements.OfType<MessageSignature>())
			{
				signature.OwnerElement = Element;
				signature.Container = this;
				signature.Document = envelope;
				signature.ComputeSignature();
				Element.AppendChild(signature.Signature.GetXml(envelope));
			}
		}

		// Reads a received header: its tokens, each UsernameToken authenticated by the manager, and
		// its signatures, each verified. Without a manager (a router), signatures by a UsernameToken
		// are left to the receiver that knows the password.
		internal static Security Read(XmlElement header, UsernameTokenManager manager)
		{
			Security security = new Security { Element = header, MustUnderstand = header.GetAttribute("mustUnderstand", Ns.Soap) == "1" };
			if (header.HasAttribute("actor", Ns.Soap)) security.Actor = header.GetAttribute("actor", Ns.Soap);
			foreach (XmlElement element in Ns.Children(header, "BinarySecurityToken", Ns.Wsse))
				security.tokens.Add(new X509SecurityToken(new X509Certificate(Convert.FromBase64String(element.InnerText)), Ns.Id(element)));
			foreach (XmlElement element in Ns.Children(header, "UsernameToken", Ns.Wsse))
				security.tokens.Add(new UsernameToken(element, manager));
			foreach (XmlElement element in Ns.Children(header, "Signature", Ns.Ds))
			{
				MessageSignature signature = MessageSignature.Verify(element, security.tokens);
				if (signature != null) security.elements.Add(signature);
			}
			return security;
		}

		// Decrypts the body content that this header's EncryptedKeys name, with the private key of
		// the LocalMachine "My" certificate that each key identifier names.
		internal void Decrypt(SoapEnvelope envelope)
		{
			foreach (XmlElement element in Ns.Children(Element, "EncryptedKey", Ns.Xenc))
			{
				EncryptedKey key = new EncryptedKey();
				key.LoadXml(element);
				XmlElement identifier = (XmlElement)element.GetElementsByTagName("KeyIdentifier", Ns.Wsse)[0];
				X509CertificateStore store = X509CertificateStore.LocalMachineStore("My");
				store.OpenRead();
				X509Certificate certificate = store.FindCertificateByKeyIdentifier(Convert.FromBase64String(identifier.InnerText)).FirstOrDefault();
				store.Close();
				if (certificate == null || !certificate.HasPrivateKey)
					throw new SecurityFault("No private key for the encrypted key", SoapException.ClientFaultCode);
				SymmetricAlgorithm aes = new RijndaelManaged();
				aes.Key = EncryptedXml.DecryptKey(key.CipherData.CipherValue, (RSA)certificate.PrivateKey, true);
				foreach (DataReference reference in key.ReferenceList)
				{
					XmlElement encrypted = (XmlElement)envelope.SelectSingleNode("//*[@Id='" + reference.Uri.Substring(1) + "']");
					XmlEncryptedData data = new XmlEncryptedData();
					data.LoadXml(encrypted);
					EncryptedXml xml = new EncryptedXml(envelope);
					xml.ReplaceData(encrypted, xml.DecryptData(data, aes));
				}
			}
		}
	}

	// SignedXml that finds the elements it references by wsu:Id.
	public class SecuritySignedXml : SignedXml
	{
		internal SecuritySignedXml(XmlDocument document) : base(document) { }

		public override XmlElement GetIdElement(XmlDocument document, string idValue)
		{
			return base.GetIdElement(document, idValue) ?? document.SelectNodes("//*[@*[local-name()='Id']]").OfType<XmlElement>()
				.FirstOrDefault(e => e.GetAttribute("Id", Ns.Wsu) == idValue || e.GetAttribute("Id") == idValue);
		}

		public XmlElement GetXml(XmlDocument document) { return (XmlElement)document.ImportNode(GetXml(), true); }
	}

	public class MessageSignature : ISecurityElement
	{
		private readonly SecurityToken signingToken;

		public MessageSignature(SecurityToken token)
		{
			signingToken = token;
			SignatureOptions = SignatureOptions.IncludeSoapBody;
		}

		public SecurityToken SigningToken { get { return signingToken; } }
		public SignatureOptions SignatureOptions { get; set; }
		public XmlElement OwnerElement { get; set; }
		public Security Container { get; set; }
		public SoapEnvelope Document { get; set; }
		public SecuritySignedXml Signature { get; private set; }

		// Signs the body (for IncludeSoapBody) with the token's key: the certificate's private RSA key
		// or the HMAC key derived from a UsernameToken's password. KeyInfo names the token.
		public void ComputeSignature()
		{
			SecuritySignedXml signed = new SecuritySignedXml(Document);
			signed.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl;
			if ((SignatureOptions & SignatureOptions.IncludeSoapBody) != 0)
			{
				Reference reference = new Reference("#" + Ns.Id(Document.Body));
				reference.AddTransform(new XmlDsigExcC14NTransform());
				signed.AddReference(reference);
			}
			signed.KeyInfo.AddClause(new KeyInfoNode(signingToken.GetReferenceXml(Document)));
			X509SecurityToken x509 = signingToken as X509SecurityToken;
			if (x509 != null)
			{
				signed.SigningKey = x509.Certificate.PrivateKey;
				signed.ComputeSignature();
			}
			else
			{
				signed.ComputeSignature(new HMACSHA1(signingToken.Key));
			}
			Signature = signed;
		}

		// Checks a received ds:Signature with the token that its KeyInfo names; null where that
		// token's key is unknown here.
		internal static MessageSignature Verify(XmlElement element, List<SecurityToken> tokens)
		{
			XmlElement reference = (XmlElement)element.GetElementsByTagName("Reference", Ns.Wsse)[0];
			SecurityToken token = tokens.FirstOrDefault(t => reference != null && "#" + t.Id == reference.GetAttribute("URI"));
			if (token == null) throw new SecurityFault("The signing token is missing", SoapException.ClientFaultCode);
			X509SecurityToken x509 = token as X509SecurityToken;
			if (x509 == null && token.Key == null) return null;
			SecuritySignedXml signed = new SecuritySignedXml(element.OwnerDocument);
			signed.LoadXml(element);
			if (!(x509 != null ? signed.CheckSignature(x509.Certificate.PublicKey.Key) : signed.CheckSignature(new HMACSHA1(token.Key))))
				throw new SecurityFault("The signature does not verify", SoapException.ClientFaultCode);
			MessageSignature signature = new MessageSignature(token) { Signature = signed, SignatureOptions = 0 };
			string body = "#" + ((SoapEnvelope)element.OwnerDocument).Body.GetAttribute("Id", Ns.Wsu);
			if (signed.SignedInfo.References.OfType<Reference>().Any(r => r.Uri == body)) signature.SignatureOptions = SignatureOptions.IncludeSoapBody;
			return signature;
		}
	}

	public class EncryptedData : ISecurityElement
	{
		private readonly SecurityToken securityToken;

		public EncryptedData(SecurityToken token) { securityToken = token; }

		public SecurityToken SecurityToken { get { return securityToken; } }
		public Security Container { get; set; }

		// Replaces the body content by xenc:EncryptedData (AES). For an X509SecurityToken the AES key
		// is new and goes, wrapped with the certificate's RSA key, into an xenc:EncryptedKey of the
		// Container's header; for a UsernameToken it is the password-derived key and KeyInfo names the token.
		public void Encrypt(SoapEnvelope envelope)
		{
			XmlEncryptedData data = new XmlEncryptedData { Id = "EncryptedContent-" + Guid.NewGuid(), Type = EncryptedXml.XmlEncElementContentUrl };
			data.EncryptionMethod = new EncryptionMethod(EncryptedXml.XmlEncAES128Url);
			SymmetricAlgorithm aes = new RijndaelManaged { KeySize = 128 };
			X509SecurityToken x509 = securityToken as X509SecurityToken;
			if (x509 != null)
			{
				EncryptedKey key = new EncryptedKey { EncryptionMethod = new EncryptionMethod(EncryptedXml.XmlEncRSAOAEPUrl) };
				key.CipherData = new CipherData(EncryptedXml.EncryptKey(aes.Key, (RSA)x509.Certificate.PublicKey.Key, true));
				key.KeyInfo.AddClause(new KeyInfoNode(x509.GetKeyIdentifierXml(envelope)));
				key.AddReference(new DataReference("#" + data.Id));
				Container.Element.AppendChild(envelope.ImportNode(key.GetXml(), true));
			}
			else
			{
				aes.Key = securityToken.Key.Take(16).ToArray();
				data.KeyInfo.AddClause(new KeyInfoNode(securityToken.GetReferenceXml(envelope)));
			}
			data.CipherData = new CipherData(new EncryptedXml().EncryptData(envelope.Body, aes, true));
			EncryptedXml.ReplaceElement(envelope.Body, data, true);
		}
	}

	public class ReferenceList
	{
		private readonly List<string> ids = new List<string>();

		public void Add(string id) { ids.Add(id); }

		public XmlElement GetXml(XmlDocument document)
		{
			XmlElement list = Ns.Element(document, "xenc:ReferenceList", Ns.Xenc);
			foreach (string id in ids) Ns.Set((XmlElement)list.AppendChild(Ns.Element(document, "xenc:DataReference", Ns.Xenc)), "URI", "", "#" + id);
			return list;
		}
	}
}
