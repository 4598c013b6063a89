using System.Xml;
using Microsoft.Web.Services3;
using Microsoft.Web.Services3.Design;

namespace dalvenia
{
	/// <summary>
	/// Policy assertion that puts the given elements (for example the reference parameters of a
	/// subscription) into the SOAP header of every outgoing client message. It makes no other
	/// filter.
	/// </summary>
	public class cHeaderAssertion : PolicyAssertion
	{
		private XmlElement[] headers;

		public cHeaderAssertion(XmlElement[] any)
		{
			this.headers = any;
		}

		public override SoapFilter CreateClientOutputFilter(FilterCreationContext context)
		{
			return new cHeaderFilter(this.headers);
		}

		public override SoapFilter CreateClientInputFilter(FilterCreationContext context)
		{
			return null;
		}

		public override SoapFilter CreateServiceInputFilter(FilterCreationContext context)
		{
			return null;
		}

		public override SoapFilter CreateServiceOutputFilter(FilterCreationContext context)
		{
			return null;
		}

		private class cHeaderFilter : SoapFilter
		{
			private XmlElement[] headers;

			public cHeaderFilter(XmlElement[] headers)
			{
				this.headers = headers;
			}

			public override SoapFilterResult ProcessMessage(SoapEnvelope envelope)
			{
				XmlElement header = envelope.Header;
				foreach (XmlElement element in this.headers)
				{
					header.AppendChild(envelope.ImportNode(element, true));
				}
				return SoapFilterResult.Continue;
			}
		}
	}
}
