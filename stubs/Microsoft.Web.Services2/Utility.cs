// Stand-in for WSE 2.0's wsu:Timestamp (Microsoft.Web.Services2.Security.Utility).
using System;
using System.Xml;

namespace Microsoft.Web.Services2.Security.Utility
{
	public class Timestamp
	{
		// A wsu:Timestamp created now that expires in five minutes.
		internal XmlElement GetXml(XmlDocument document)
		{
			XmlElement timestamp = Ns.Element(document, "wsu:Timestamp", Ns.Wsu);
			timestamp.AppendChild(Ns.Element(document, "wsu:Created", Ns.Wsu, XmlConvert.ToString(DateTime.UtcNow, "yyyy-MM-ddTHH:mm:ssZ")));
			timestamp.AppendChild(Ns.Element(document, "wsu:Expires", Ns.Wsu, XmlConvert.ToString(DateTime.UtcNow.AddMinutes(5), "yyyy-MM-ddTHH:mm:ssZ")));
			return timestamp;
		}
	}
}
