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
			// Return the password that web.config's credentials hold for this username; none for an unknown one.
			System.Web.Configuration.AuthenticationSection section = (System.Web.Configuration.AuthenticationSection)System.Web.Configuration.WebConfigurationManager.GetSection("system.web/authentication");
			System.Web.Configuration.FormsAuthenticationUser user = section.Forms.Credentials.Users[token.Username];
			return user == null ? null : user.Password;
		}

	}
}
