/*
 * Receive filter that cSecurityAssertion creates for incoming replies, using the assertion's
 * service and client actors; ProcessMessage passes each envelope to the base
 * ReceiveSecurityFilter.
 */
using Microsoft.Web.Services3;
using Microsoft.Web.Services3.Security;
namespace dalvenia
{
	public class cSecurityReceiveFilter :ReceiveSecurityFilter
	{
		public cSecurityReceiveFilter(cSecurityAssertion assertion)
			: base(assertion.ServiceActor, true, assertion.ClientActor)
		{

		}

		public override void ValidateMessageSecurity(Microsoft.Web.Services3.SoapEnvelope envelope, Microsoft.Web.Services3.Security.Security security)
		{
		}

		public override Microsoft.Web.Services3.SoapFilterResult ProcessMessage(Microsoft.Web.Services3.SoapEnvelope envelope)
		{
			return base.ProcessMessage(envelope);
		}
	}
}
