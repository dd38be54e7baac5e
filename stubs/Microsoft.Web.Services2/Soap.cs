// Stand-in for WSE 2.0 (Microsoft.Web.Services2), which no registry serves: the SOAP envelope and
// its context, filters and pipeline, the client protocol that writes the security and addressing
// headers of each call, and the server SoapExtension that checks and removes them.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using System.Web.Services.Protocols;
using System.Xml;
using Microsoft.Web.Services2.Messaging;
using Microsoft.Web.Services2.Security.Tokens;

namespace Microsoft.Web.Services2
{
	internal static class Ns
	{
		public const string Soap = "http://schemas.xmlsoap.org/soap/envelope/";
		public const string Wsse = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd";
		public const string Wsu = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd";
		public const string Wsa = "http://schemas.xmlsoap.org/ws/2004/03/addressing";
		public const string Ds = "http://www.w3.org/2000/09/xmldsig#";
		public const string Xenc = "http://www.w3.org/2001/04/xmlenc#";

		public static XmlElement Element(XmlDocument document, string qualifiedName, string ns, string text = null)
		{
			XmlElement element = document.CreateElement(qualifiedName, ns);
			if (text != null) element.InnerText = text;
			return element;
		}

		public static void Set(XmlElement element, string qualifiedName, string ns, string value)
		{
			XmlAttribute attribute = element.OwnerDocument.CreateAttribute(qualifiedName, ns);
			attribute.Value = value;
			element.SetAttributeNode(attribute);
		}

		// The element's wsu:Id, given one first where it has none.
		public static string Id(XmlElement element)
		{
			string id = element.GetAttribute("Id", Wsu);
			if (id.Length == 0) Set(element, "wsu:Id", Wsu, id = "Id-" + Guid.NewGuid());
			return id;
		}

		public static IEnumerable<XmlElement> Children(XmlElement parent, string localName, string ns)
		{
			return parent.ChildNodes.OfType<XmlElement>().Where(e => e.LocalName == localName && e.NamespaceURI == ns).ToList();
		}
	}

	public class SoapEnvelope : XmlDocument
	{
		private readonly SoapContext context = new SoapContext();

		public SoapEnvelope()
		{
			PreserveWhitespace = true;
		}

		public SoapContext Context { get { return context; } }

		public XmlElement Header
		{
			get
			{
				XmlElement header = DocumentElement["Header", Ns.Soap];
				if (header == null) header = (XmlElement)DocumentElement.PrependChild(Ns.Element(this, "soap:Header", Ns.Soap));
				return header;
			}
		}

		public XmlElement Body { get { return DocumentElement["Body", Ns.Soap]; } }

		internal IEnumerable<XmlElement> SecurityHeaders { get { return Ns.Children(Header, "Security", Ns.Wsse); } }
	}

	public class SoapContext
	{
		private Security.Security security = new Security.Security();
		private readonly List<Security.Security> extendedSecurity = new List<Security.Security>();

		// The actorless header: the ultimate receiver's.
		public Security.Security Security { get { return security; } internal set { security = value; } }

		// The headers for other actors.
		public List<Security.Security> ExtendedSecurity { get { return extendedSecurity; } }
	}

	public abstract class SoapOutputFilter
	{
		public abstract void ProcessMessage(SoapEnvelope envelope);
	}

	public class Pipeline
	{
		private readonly List<SoapOutputFilter> outputFilters = new List<SoapOutputFilter>();

		public List<SoapOutputFilter> OutputFilters { get { return outputFilters; } }
	}

	public class WebServicesClientProtocol : SoapHttpClientProtocol
	{
		private readonly SoapContext requestSoapContext = new SoapContext();

		public SoapContext RequestSoapContext { get { return requestSoapContext; } }

		protected override WebRequest GetWebRequest(Uri uri)
		{
			return new SecuredRequest((HttpWebRequest)base.GetWebRequest(uri), this);
		}

		// Adds the addressing headers and every Security header of the request context to the
		// message the base class wrote: all encryption first, then the signatures.
		internal byte[] Secure(byte[] message, string action)
		{
			SoapEnvelope envelope = new SoapEnvelope();
			envelope.Load(new MemoryStream(message));
			XmlElement header = envelope.Header;
			header.AppendChild(Ns.Element(envelope, "wsa:Action", Ns.Wsa, action.Trim('"')));
			header.AppendChild(Ns.Element(envelope, "wsa:MessageID", Ns.Wsa, "uuid:" + Guid.NewGuid()));
			header.AppendChild(Ns.Element(envelope, "wsa:To", Ns.Wsa, Url));
			List<Security.Security> headers = new List<Security.Security> { requestSoapContext.Security };
			headers.AddRange(requestSoapContext.ExtendedSecurity);
			foreach (Security.Security security in headers) security.Write(envelope);
			foreach (Security.Security security in headers) security.Sign(envelope);
			MemoryStream secured = new MemoryStream();
			envelope.Save(secured);
			return secured.ToArray();
		}

		// Holds what the base class writes until the response is asked for, then sends it secured.
		private class SecuredRequest : WebRequest
		{
			private readonly HttpWebRequest inner;
			private readonly WebServicesClientProtocol protocol;
			private readonly MemoryStream written = new MemoryStream();

			public SecuredRequest(HttpWebRequest inner, WebServicesClientProtocol protocol)
			{
				this.inner = inner;
				this.protocol = protocol;
			}

			public override string Method { get { return inner.Method; } set { inner.Method = value; } }
			public override WebHeaderCollection Headers { get { return inner.Headers; } set { inner.Headers = value; } }
			public override string ContentType { get { return inner.ContentType; } set { inner.ContentType = value; } }
			public override Uri RequestUri { get { return inner.RequestUri; } }

			public override Stream GetRequestStream() { return written; }

			public override IAsyncResult BeginGetRequestStream(AsyncCallback callback, object state)
			{
				TaskCompletionSource<Stream> source = new TaskCompletionSource<Stream>(state);
				source.SetResult(written);
				if (callback != null) Task.Run(() => callback(source.Task));
				return source.Task;
			}

			public override Stream EndGetRequestStream(IAsyncResult asyncResult) { return written; }

			public override WebResponse GetResponse()
			{
				Send();
				// The answer is returned as received. WSE 2.0's client reads the response's
				// Security headers into a ResponseSoapContext, but this stub checks none of them.
				return inner.GetResponse();
			}

			public override IAsyncResult BeginGetResponse(AsyncCallback callback, object state)
			{
				Send();
				return inner.BeginGetResponse(callback, state);
			}

			public override WebResponse EndGetResponse(IAsyncResult asyncResult) { return inner.EndGetResponse(asyncResult); }

			private void Send()
			{
				byte[] message = protocol.Secure(written.ToArray(), inner.Headers["SOAPAction"] ?? "");
				inner.ContentLength = message.Length;
				using (Stream stream = inner.GetRequestStream()) stream.Write(message, 0, message.Length);
			}
		}
	}

	// The service's SoapExtension (registered in its web.config): reads every Security header of the
	// request through the UsernameTokenManager named by the appSettings entry "usernameTokenManager",
	// which checks the signatures, decrypts the body, removes those headers, and refuses a wsa:To
	// that differs from the service class's [SoapActor].
	public class WebServicesExtension : SoapExtension
	{
		private string actor;
		private Stream wire;
		private MemoryStream buffer;

		public override object GetInitializer(Type serviceType)
		{
			SoapActorAttribute attribute = (SoapActorAttribute)Attribute.GetCustomAttribute(serviceType, typeof(SoapActorAttribute));
			return attribute == null ? null : attribute.Actor;
		}

		public override object GetInitializer(LogicalMethodInfo methodInfo, SoapExtensionAttribute attribute) { return null; }

		public override void Initialize(object initializer) { actor = (string)initializer; }

		public override Stream ChainStream(Stream stream)
		{
			wire = stream;
			return buffer = new MemoryStream();
		}

		public override void ProcessMessage(SoapMessage message)
		{
			if (message.Stage == SoapMessageStage.BeforeDeserialize)
			{
				SoapEnvelope envelope = new SoapEnvelope();
				envelope.Load(wire);
				Receive(envelope);
				envelope.Save(buffer);
				buffer.Position = 0;
			}
			else if (message.Stage == SoapMessageStage.AfterSerialize)
			{
				buffer.Position = 0;
				// The service's response is copied out unchanged. WSE 2.0 writes the service's
				// ResponseSoapContext security into responses, but this stub adds no headers to
				// them.
				buffer.CopyTo(wire);
			}
		}

		private void Receive(SoapEnvelope envelope)
		{
			string managerType = ConfigurationManager.AppSettings["usernameTokenManager"];
			UsernameTokenManager manager = managerType == null ? new UsernameTokenManager() : (UsernameTokenManager)Activator.CreateInstance(Type.GetType(managerType, true));
			List<Security.Security> headers = envelope.SecurityHeaders.Select(h => Security.Security.Read(h, manager)).ToList();
			foreach (Security.Security security in headers)
			{
				security.Decrypt(envelope);
				// The Security objects that were read are then dropped, so the service cannot
				// reach the received tokens. In WSE 2.0 they are available through
				// RequestSoapContext.Current.
				security.Element.ParentNode.RemoveChild(security.Element);
			}
			XmlElement to = envelope.Header["To", Ns.Wsa];
			if (actor != null && to != null && to.InnerText != actor)
				throw new SoapException("The message is addressed to " + to.InnerText + ", not to " + actor, SoapException.ClientFaultCode);
		}
	}
}
