// Stand-in for WSE 3.0's WebServicesClientProtocol, SoapEnvelope, SoapFilter and SoapFilterResult:
// a SOAP client protocol whose policy's client output filters run on each request envelope before
// it is sent, and whose client input filters run on each response envelope before it is read.
using System.IO;
using System.Text;
using System.Web.Services.Protocols;
using System.Xml;
using Microsoft.Web.Services3.Design;

namespace Microsoft.Web.Services3
{
	public enum SoapFilterResult
	{
		Continue,
		Terminate
	}

	public abstract class SoapFilter
	{
		public abstract SoapFilterResult ProcessMessage(SoapEnvelope envelope);
	}

	/// <summary>
	/// The whole SOAP message as a document, as the filters see it.
	/// </summary>
	public class SoapEnvelope : XmlDocument
	{
		/// <summary>
		/// The Header element, created before the Body when the message has none.
		/// </summary>
		public XmlElement Header
		{
			get
			{
				XmlElement envelope = this.DocumentElement;
				foreach (XmlNode node in envelope.ChildNodes)
				{
					if (node.NodeType == XmlNodeType.Element && node.LocalName == "Header" && node.NamespaceURI == envelope.NamespaceURI)
					{
						return (XmlElement)node;
					}
				}
				XmlElement header = this.CreateElement(envelope.Prefix, "Header", envelope.NamespaceURI);
				envelope.PrependChild(header);
				return header;
			}
		}
	}

	public class WebServicesClientProtocol : SoapHttpClientProtocol
	{
		private Policy policy;

		public void SetPolicy(Policy policy)
		{
			this.policy = policy;
		}

		protected override XmlWriter GetWriterForMessage(SoapClientMessage message, int bufferSize)
		{
			if (this.policy == null)
			{
				return base.GetWriterForMessage(message, bufferSize);
			}
			return new cFilteringWriter(this, message.Stream);
		}

		protected override XmlReader GetReaderForMessage(SoapClientMessage message, int bufferSize)
		{
			XmlReader reader = base.GetReaderForMessage(message, bufferSize);
			if (this.policy == null)
			{
				return reader;
			}
			SoapEnvelope envelope = new SoapEnvelope();
			envelope.Load(reader);
			this.runfilters(envelope, false);
			return new XmlNodeReader(envelope);
		}

		private void runfilters(SoapEnvelope envelope, bool output)
		{
			FilterCreationContext context = new FilterCreationContext();
			foreach (PolicyAssertion assertion in this.policy.Assertions)
			{
				SoapFilter filter = output ? assertion.CreateClientOutputFilter(context) : assertion.CreateClientInputFilter(context);
				if (filter != null && filter.ProcessMessage(envelope) == SoapFilterResult.Terminate)
				{
					break;
				}
			}
		}

		/// <summary>
		/// Collects the request as the framework writes it. When the Envelope element is closed and
		/// flushed, the filters run on it and the result goes to the request stream.
		/// </summary>
		private class cFilteringWriter : XmlTextWriter
		{
			private WebServicesClientProtocol protocol;
			private MemoryStream buffer;
			private Stream target;
			private int depth;
			private bool sent;

			public cFilteringWriter(WebServicesClientProtocol protocol, Stream target)
				: this(protocol, target, new MemoryStream())
			{
			}

			private cFilteringWriter(WebServicesClientProtocol protocol, Stream target, MemoryStream buffer)
				: base(buffer, new UTF8Encoding(false))
			{
				this.protocol = protocol;
				this.target = target;
				this.buffer = buffer;
			}

			public override void WriteStartElement(string prefix, string localName, string ns)
			{
				base.WriteStartElement(prefix, localName, ns);
				this.depth++;
			}

			public override void WriteEndElement()
			{
				base.WriteEndElement();
				this.depth--;
			}

			public override void WriteFullEndElement()
			{
				base.WriteFullEndElement();
				this.depth--;
			}

			public override void Flush()
			{
				base.Flush();
				if (this.depth > 0 || this.sent)
				{
					return;
				}
				this.sent = true;
				SoapEnvelope envelope = new SoapEnvelope();
				envelope.Load(new MemoryStream(this.buffer.ToArray()));
				this.protocol.runfilters(envelope, true);
				XmlTextWriter writer = new XmlTextWriter(new StreamWriter(this.target, new UTF8Encoding(false)));
				envelope.WriteTo(writer);
				writer.Flush();
			}
		}
	}
}
