/*
 * Send filter that adds the username token from cSecurityAssertion to the WS-Security header of
 * each outgoing client message.
 */
using Microsoft.Web.Services3;
using Microsoft.Web.Services3.Design;
using Microsoft.Web.Services3.Messaging;
using Microsoft.Web.Services3.Security;
using Microsoft.Web.Services3.Security.Tokens;
namespace dalvenia
{
	public class cSecuritySendFilter : SendSecurityFilter
	{
		Microsoft.Web.Services3.Security.Tokens.UsernameToken usernametoken;
		public cSecuritySendFilter(cSecurityAssertion assertion, UsernameToken token)
			: base(assertion.ServiceActor, true, assertion.ClientActor)
		{
			this.usernametoken = token;
		}

		public override void SecureMessage(Microsoft.Web.Services3.SoapEnvelope envelope, Microsoft.Web.Services3.Security.Security security)
		{

			// The same token object is added on every message this filter secures.
			security.Tokens.Add(this.usernametoken);
			// The Security header is not marked mustUnderstand, so the receiver does not have to
			// process it to accept the message.
			security.MustUnderstand = false;
		}

	}
}
