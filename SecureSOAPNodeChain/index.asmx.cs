using System.Web.Services;
using Microsoft.Web.Services2;
using Microsoft.Web.Services2.Messaging;
using Microsoft.Web.Services2.Security;
using Microsoft.Web.Services2.Security.Tokens;
namespace SecureSOAPNodeChain
{
	/// <summary>
	/// Summary description for index.
	/// </summary>
	/// 
	[WebService(Namespace="http://demos.example/SecureSOAPNodeChain/index")]
	[SoapActor("http://localhost/securesoapnodechain/sr1/sr1route.ashx")]
	public class index : System.Web.Services.WebService
	{
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		public index()
		{
			//CODEGEN: This call is required by the ASP.NET Web Services Designer
			InitializeComponent();
		}
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if(disposing)
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}
		[WebMethod]
		public string ProcessTransaction(string sAccID)
		{
			if (sAccID.Length>0)
				return "Transaction Success";
			else
				return "Transaction Failure";
		}

	}
	
	public class MyWSDLAddress : System.Web.Services.Description.SoapExtensionReflector
	{
		public MyWSDLAddress() : base()
		{
		}
		
		public override void ReflectMethod() 
		{
			System.Web.Services.Description.SoapAddressBinding
				soapAddress=(System.Web.Services.Description.SoapAddressBinding)ReflectionContext.Port.Extensions.Find(typeof(System.Web.Services.Description.SoapAddressBinding));
			soapAddress.Location="http://localhost/dotnetproj/securesoapnodechain/sr1/sr1route.ashx";
		}
	}
}
