// Stand-in for WSE 3.0's Microsoft.Web.Services3.Design: a policy is an ordered list of assertions,
// and each assertion makes the filters that run on the messages of a client or a service.
using System.Collections.ObjectModel;

namespace Microsoft.Web.Services3.Design
{
	public class FilterCreationContext
	{
	}

	public abstract class PolicyAssertion
	{
		public abstract SoapFilter CreateClientInputFilter(FilterCreationContext context);

		public abstract SoapFilter CreateClientOutputFilter(FilterCreationContext context);

		public abstract SoapFilter CreateServiceInputFilter(FilterCreationContext context);

		public abstract SoapFilter CreateServiceOutputFilter(FilterCreationContext context);
	}

	public abstract class SecurityPolicyAssertion : PolicyAssertion
	{
		protected SecurityPolicyAssertion()
		{
		}

		/// <summary>
		/// The actors (SOAP roles) that the service and the client security headers are meant for;
		/// empty means the final receiver.
		/// </summary>
		public string ServiceActor { get; set; } = "";

		public string ClientActor { get; set; } = "";
	}

	public class Policy
	{
		public Policy()
		{
		}

		public Policy(PolicyAssertion[] assertions)
		{
			foreach (PolicyAssertion assertion in assertions)
			{
				this.Assertions.Add(assertion);
			}
		}

		/// <summary>
		/// The filters of the assertions run in this order.
		/// </summary>
		public Collection<PolicyAssertion> Assertions { get; } = new Collection<PolicyAssertion>();
	}
}
