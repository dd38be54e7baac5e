// Stand-in for WSE 2.0's certificates (Microsoft.Web.Services2.Security.X509): the machine's and
// the user's certificate stores, searched by Subject Key Identifier.
using System;
using System.Linq;
using System.Security.Cryptography.X509Certificates;

namespace Microsoft.Web.Services2.Security.X509
{
	public class X509Certificate : X509Certificate2
	{
		internal X509Certificate(byte[] rawData) : base(rawData) { }

		internal X509Certificate(X509Certificate2 certificate) : base(certificate) { }

		internal byte[] KeyIdentifier
		{
			get
			{
				X509SubjectKeyIdentifierExtension extension = Extensions.OfType<X509SubjectKeyIdentifierExtension>().First();
				return Enumerable.Range(0, extension.SubjectKeyIdentifier.Length / 2).Select(i => Convert.ToByte(extension.SubjectKeyIdentifier.Substring(2 * i, 2), 16)).ToArray();
			}
		}
	}

	public class X509CertificateStore
	{
		private readonly X509Store store;

		private X509CertificateStore(string storeName, StoreLocation location) { store = new X509Store(storeName, location); }

		public static X509CertificateStore LocalMachineStore(string storeName) { return new X509CertificateStore(storeName, StoreLocation.LocalMachine); }

		public static X509CertificateStore CurrentUserStore(string storeName) { return new X509CertificateStore(storeName, StoreLocation.CurrentUser); }

		public bool OpenRead()
		{
			store.Open(OpenFlags.ReadOnly);
			return true;
		}

		public void Close() { store.Close(); }

		// The certificates whose Subject Key Identifier equals the bytes, with their private keys where the store has them.
		public X509Certificate[] FindCertificateByKeyIdentifier(byte[] keyIdentifier)
		{
			string hex = BitConverter.ToString(keyIdentifier).Replace("-", "");
			return store.Certificates.Find(X509FindType.FindBySubjectKeyIdentifier, hex, false).OfType<X509Certificate2>().Select(c => new X509Certificate(c)).ToArray();
		}
	}
}
