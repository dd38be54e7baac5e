using System.Web.Security;
using System.Web.Services;
using System.Web.Services.Protocols;
using Microsoft.Web.Services2;
using Microsoft.Web.Services2.Messaging;
using Microsoft.Web.Services2.Security;
using Microsoft.Web.Services2.Security.Tokens;

namespace SecureSOAPNodeChain
{
	/// <summary>
	/// Custom UserNameToken Manager to validate the username and password
	/// </summary>
	public class CustomUsernameTokenManager : Microsoft.Web.Services2.Security.Tokens.UsernameTokenManager
	{

		public CustomUsernameTokenManager()
		{
		}

		protected override string AuthenticateToken(Microsoft.Web.Services2.Security.Tokens.UsernameToken token) {
			// Return the password expected for every username.
			return "DEF";
		}

	}
}
