/*
 * Policy assertion that adds a username token to outgoing client messages. The client output
 * filter adds the token passed to the constructor, and the client input filter handles the
 * replies.
 */
using Microsoft.Web.Services3;
using Microsoft.Web.Services3.Design;
using Microsoft.Web.Services3.Messaging;
using Microsoft.Web.Services3.Security.Tokens;
namespace dalvenia
{
	public class cSecurityAssertion : SecurityPolicyAssertion
	{
		/// <summary>
		/// Held from construction and passed to every send filter this assertion creates, so all
		/// messages carry this same token.
		/// </summary>
		private UsernameToken usernametoken;
		public cSecurityAssertion(UsernameToken token)
		{
			this.usernametoken = token;
		}

		public override SoapFilter CreateServiceInputFilter(FilterCreationContext context)
		{
			throw new System.Exception("The method or operation is not implemented.");
		}

		public override SoapFilter CreateServiceOutputFilter(FilterCreationContext context)
		{
			throw new System.Exception("The method or operation is not implemented.");
		}

		/// <summary>
		/// The receive filter takes its actors from this assertion.
		/// </summary>
		public override SoapFilter CreateClientInputFilter(FilterCreationContext context)
		{
			return new cSecurityReceiveFilter(this);
		}

		public override SoapFilter CreateClientOutputFilter(FilterCreationContext context)
		{
			return new cSecuritySendFilter(this, this.usernametoken);
		}
	}
}
