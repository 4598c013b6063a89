// Stand-in for WSE 3.0's Microsoft.Web.Services3.Security: the WS-Security (OASIS 2004) header of a
// SOAP message, and the filters that write it into requests and read it from responses.
using System.Collections.ObjectModel;
using System.Xml;

namespace Microsoft.Web.Services3.Security
{
	public class Security
	{
		internal const string WSSE = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd";
		internal const string WSU = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd";

		private string actor;

		public Security(string actor)
		{
			this.actor = actor;
		}

		public bool MustUnderstand { get; set; } = true;

		public Collection<Microsoft.Web.Services3.Security.Tokens.UsernameToken> Tokens { get; } = new Collection<Microsoft.Web.Services3.Security.Tokens.UsernameToken>();

		/// <summary>
		/// The wsse:Security header element, with the envelope's SOAP namespace on its attributes.
		/// </summary>
		internal XmlElement GetXml(SoapEnvelope envelope)
		{
			XmlElement soap = envelope.DocumentElement;
			bool soap12 = soap.NamespaceURI == "http://www.w3.org/2003/05/soap-envelope";
			XmlElement header = envelope.CreateElement("wsse", "Security", WSSE);
			if (this.MustUnderstand)
			{
				header.Attributes.Append(envelope.CreateAttribute(soap.Prefix, "mustUnderstand", soap.NamespaceURI)).Value = soap12 ? "true" : "1";
			}
			if (!string.IsNullOrEmpty(this.actor))
			{
				header.Attributes.Append(envelope.CreateAttribute(soap.Prefix, soap12 ? "role" : "actor", soap.NamespaceURI)).Value = this.actor;
			}
			foreach (Microsoft.Web.Services3.Security.Tokens.UsernameToken token in this.Tokens)
			{
				header.AppendChild(token.GetXml(envelope));
			}
			return header;
		}
	}

	/// <summary>
	/// Builds the Security header of each outgoing message: SecureMessage fills it, then it is added
	/// to the message's Header.
	/// </summary>
	public abstract class SendSecurityFilter : SoapFilter
	{
		private string actor;

		protected SendSecurityFilter(string serviceActor, bool isClient, string clientActor)
		{
			this.actor = isClient ? clientActor : serviceActor;
		}

		public abstract void SecureMessage(SoapEnvelope envelope, Security security);

		public override SoapFilterResult ProcessMessage(SoapEnvelope envelope)
		{
			Security security = new Security(this.actor);
			this.SecureMessage(envelope, security);
			envelope.Header.AppendChild(security.GetXml(envelope));
			return SoapFilterResult.Continue;
		}
	}

	/// <summary>
	/// Hands each incoming message to ValidateMessageSecurity, which throws to reject it.
	/// </summary>
	public abstract class ReceiveSecurityFilter : SoapFilter
	{
		private string actor;

		protected ReceiveSecurityFilter(string serviceActor, bool isClient, string clientActor)
		{
			this.actor = isClient ? clientActor : serviceActor;
		}

		public abstract void ValidateMessageSecurity(SoapEnvelope envelope, Security security);

		public override SoapFilterResult ProcessMessage(SoapEnvelope envelope)
		{
			this.ValidateMessageSecurity(envelope, new Security(this.actor));
			return SoapFilterResult.Continue;
		}
	}
}
