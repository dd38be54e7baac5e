// Stand-in for WSE 2.0's messaging (Microsoft.Web.Services2.Messaging): the SOAP router, an
// IHttpHandler configured by the appSettings entries "nextHop" and "outputFilter", and SoapActor.
using System;
using System.IO;
using System.Net;
using System.Linq;
using System.Web;
using System.Web.Configuration;
using System.Web.Services.Protocols;
using System.Xml;

namespace Microsoft.Web.Services2.Messaging
{
	[AttributeUsage(AttributeTargets.Class)]
	public class SoapActorAttribute : Attribute
	{
		private readonly string actor;

		public SoapActorAttribute(string actor) { this.actor = actor; }

		public string Actor { get { return actor; } }
	}

	public class SoapHttpRouter : IHttpHandler
	{
		public bool IsReusable { get { return false; } }

		// Reads the actorless Security header into the context, asks for the next hop, runs the
		// forward pipeline and relays the next node's answer; an exception becomes a SOAP fault.
		public void ProcessRequest(HttpContext context)
		{
			HttpResponse response = context.Response;
			try
			{
				SoapEnvelope envelope = new SoapEnvelope();
				envelope.Load(context.Request.InputStream);
				XmlElement actorless = envelope.SecurityHeaders.FirstOrDefault(h => !h.HasAttribute("actor", Ns.Soap));
				if (actorless != null) envelope.Context.Security = Security.Security.Read(actorless, null);
				Uri next = ProcessRequestMessage(envelope);
				foreach (SoapOutputFilter filter in CreateForwardRequestPipeline().OutputFilters) filter.ProcessMessage(envelope);

				HttpWebRequest request = (HttpWebRequest)WebRequest.Create(next);
				request.Method = "POST";
				request.ContentType = context.Request.ContentType;
				request.Headers["SOAPAction"] = context.Request.Headers["SOAPAction"];
				using (Stream stream = request.GetRequestStream()) envelope.Save(stream);
				HttpWebResponse answer;
				try { answer = (HttpWebResponse)request.GetResponse(); }
				catch (WebException e)
				{
					if (e.Response == null) throw;
					answer = (HttpWebResponse)e.Response;
				}
				using (answer)
				{
					response.StatusCode = (int)answer.StatusCode;
					response.ContentType = answer.ContentType;
					answer.GetResponseStream().CopyTo(response.OutputStream);
				}
			}
			catch (Exception e)
			{
				SoapException fault = e as SoapException ?? new SoapException(e.Message, SoapException.ServerFaultCode);
				response.StatusCode = 500;
				response.ContentType = "text/xml; charset=utf-8";
				response.Write("<soap:Envelope xmlns:soap=\"" + Ns.Soap + "\"><soap:Body><soap:Fault><faultcode>soap:" + fault.Code.Name
					+ "</faultcode><faultstring>" + System.Security.SecurityElement.Escape(fault.Message) + "</faultstring></soap:Fault></soap:Body></soap:Envelope>");
			}
		}

		protected virtual Uri ProcessRequestMessage(SoapEnvelope message)
		{
			// WSE 2.0's router takes the next hop from its referral cache. This stub reads a
			// single appSettings address, so every request goes to the same node, and a missing
			// "nextHop" entry makes the Uri constructor throw, which becomes a fault.
			return new Uri(WebConfigurationManager.AppSettings["nextHop"]);
		}

		protected virtual Pipeline CreateForwardRequestPipeline()
		{
			Pipeline pipeline = new Pipeline();
			string filter = WebConfigurationManager.AppSettings["outputFilter"];
			if (filter != null) pipeline.OutputFilters.Add((SoapOutputFilter)Activator.CreateInstance(Type.GetType(filter, true)));
			return pipeline;
		}
	}
}
