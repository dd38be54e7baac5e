// Stand-in for WSE 2.0's security tokens (Microsoft.Web.Services2.Security.Tokens): the X.509 and
// username tokens, their XML, and the manager that gives the password expected for a username.
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Web.Services.Protocols;
using System.Xml;
using Microsoft.Web.Services2.Security.X509;

namespace Microsoft.Web.Services2.Security.Tokens
{
	public abstract class SecurityToken
	{
		protected SecurityToken(string id) { Id = id ?? "SecurityToken-" + Guid.NewGuid(); }

		internal string Id { get; private set; }

		// The symmetric key of the token; null where it has none.
		internal virtual byte[] Key { get { return null; } }

		public abstract XmlElement GetXml(XmlDocument document);

		internal XmlElement GetReferenceXml(XmlDocument document)
		{
			XmlElement reference = Ns.Element(document, "wsse:SecurityTokenReference", Ns.Wsse);
			Ns.Set((XmlElement)reference.AppendChild(Ns.Element(document, "wsse:Reference", Ns.Wsse)), "URI", "", "#" + Id);
			return reference;
		}

		protected XmlElement Token(XmlDocument document, string name)
		{
			XmlElement token = Ns.Element(document, "wsse:" + name, Ns.Wsse);
			Ns.Set(token, "wsu:Id", Ns.Wsu, Id);
			return token;
		}
	}

	public class X509SecurityToken : SecurityToken
	{
		private readonly X509Certificate certificate;

		public X509SecurityToken(X509Certificate certificate) : this(certificate, null) { }

		internal X509SecurityToken(X509Certificate certificate, string id) : base(id) { this.certificate = certificate; }

		public X509Certificate Certificate { get { return certificate; } }

		// A wsse:BinarySecurityToken holding the certificate.
		public override XmlElement GetXml(XmlDocument document)
		{
			XmlElement token = Token(document, "BinarySecurityToken");
			Ns.Set(token, "ValueType", "", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3");
			Ns.Set(token, "EncodingType", "", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary");
			token.InnerText = Convert.ToBase64String(certificate.RawData);
			return token;
		}

		internal XmlElement GetKeyIdentifierXml(XmlDocument document)
		{
			XmlElement reference = Ns.Element(document, "wsse:SecurityTokenReference", Ns.Wsse);
			XmlElement identifier = (XmlElement)reference.AppendChild(Ns.Element(document, "wsse:KeyIdentifier", Ns.Wsse, Convert.ToBase64String(certificate.KeyIdentifier)));
			Ns.Set(identifier, "ValueType", "", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509SubjectKeyIdentifier");
			return reference;
		}
	}

	public enum PasswordOption
	{
		SendNone,
		SendHashed,
		SendPlainText
	}

	public class UsernameToken : SecurityToken
	{
		private const string Digest = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0#PasswordDigest";
		private readonly string username;
		private readonly string password;
		private readonly PasswordOption passwordOption;
		private readonly byte[] nonce = new byte[16];
		private readonly string created = XmlConvert.ToString(DateTime.UtcNow, "yyyy-MM-ddTHH:mm:ssZ");

		public UsernameToken(string username, string password, PasswordOption passwordOption) : base(null)
		{
			this.username = username;
			this.password = password;
			this.passwordOption = passwordOption;
			RandomNumberGenerator.Create().GetBytes(nonce);
		}

		// A received token: the manager gives the password expected for its username, which must
		// match the password the token carries, if it carries one.
		internal UsernameToken(XmlElement element, UsernameTokenManager manager) : base(Ns.Id(element))
		{
			username = element["Username", Ns.Wsse].InnerText;
			nonce = Convert.FromBase64String(element["Nonce", Ns.Wsse].InnerText);
			created = element["Created", Ns.Wsu].InnerText;
			if (manager == null) return;
			password = manager.Authenticate(this);
			XmlElement sent = element["Password", Ns.Wsse];
			if (password == null || sent != null && sent.InnerText != (sent.GetAttribute("Type") == Digest ? PasswordDigest : password))
				throw new SecurityFault("The security token could not be authenticated or authorized", SoapException.ClientFaultCode);
		}

		public string Username { get { return username; } }

		// HMAC-SHA1 of the nonce and creation time, keyed by the password.
		internal override byte[] Key
		{
			get { return password == null ? null : new HMACSHA1(Encoding.UTF8.GetBytes(password)).ComputeHash(nonce.Concat(Encoding.UTF8.GetBytes(created)).ToArray()); }
		}

		private string PasswordDigest
		{
			get { return Convert.ToBase64String(SHA1.Create().ComputeHash(nonce.Concat(Encoding.UTF8.GetBytes(created + password)).ToArray())); }
		}

		public override XmlElement GetXml(XmlDocument document)
		{
			XmlElement token = Token(document, "UsernameToken");
			token.AppendChild(Ns.Element(document, "wsse:Username", Ns.Wsse, username));
			if (passwordOption != PasswordOption.SendNone)
			{
				XmlElement sent = (XmlElement)token.AppendChild(Ns.Element(document, "wsse:Password", Ns.Wsse, passwordOption == PasswordOption.SendHashed ? PasswordDigest : password));
				if (passwordOption == PasswordOption.SendHashed) Ns.Set(sent, "Type", "", Digest);
			}
			token.AppendChild(Ns.Element(document, "wsse:Nonce", Ns.Wsse, Convert.ToBase64String(nonce)));
			token.AppendChild(Ns.Element(document, "wsu:Created", Ns.Wsu, created));
			return token;
		}
	}

	// Gives the password expected for a token's username; the stand-in knows no accounts of its own.
	public class UsernameTokenManager
	{
		/// <summary>
		/// This is always null, so with the base manager every received UsernameToken fails
		/// authentication and raises a SecurityFault. WSE 2.0's base manager instead checks
		/// plain-text passwords against Windows accounts.
		/// </summary>
		protected virtual string AuthenticateToken(UsernameToken token) { return null; }

		internal string Authenticate(UsernameToken token) { return AuthenticateToken(token); }
	}
}
