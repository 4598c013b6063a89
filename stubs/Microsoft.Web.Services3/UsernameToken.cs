// Stand-in for WSE 3.0's Microsoft.Web.Services3.Security.Tokens.UsernameToken: the UsernameToken of
// the WS-Security UsernameToken Profile 1.0, with the password as text or as a digest.
using System;
using System.Security.Cryptography;
using System.Text;
using System.Xml;

namespace Microsoft.Web.Services3.Security.Tokens
{
	/// <summary>
	/// This stub has only two options, SendHashed and SendPlainText; WSE 3.0's PasswordOption also
	/// has SendNone, which sends the token with no password.
	/// </summary>
	public enum PasswordOption
	{
		SendHashed,
		SendPlainText
	}

	public class UsernameToken
	{
		private const string PROFILE = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0";
		private const string BASE64BINARY = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary";
		private string username;
		private string password;
		private PasswordOption option;

		public UsernameToken(string username, string password, PasswordOption option)
		{
			this.username = username;
			this.password = password;
			this.option = option;
		}

		/// <summary>
		/// Each call makes a new Nonce and Created, so no two messages carry the same digest.
		/// PasswordDigest = Base64(SHA-1(nonce + created + password)), nonce as raw bytes, created and
		/// password as UTF-8.
		/// </summary>
		internal XmlElement GetXml(XmlDocument document)
		{
			XmlElement token = document.CreateElement("wsse", "UsernameToken", Security.WSSE);
			XmlAttribute id = document.CreateAttribute("wsu", "Id", Security.WSU);
			id.Value = "SecurityToken-" + Guid.NewGuid().ToString();
			token.Attributes.Append(id);
			this.append(token, "wsse", "Username", Security.WSSE, this.username);
			if (this.option == PasswordOption.SendPlainText)
			{
				this.append(token, "wsse", "Password", Security.WSSE, this.password).SetAttribute("Type", PROFILE + "#PasswordText");
				return token;
			}
			byte[] nonce = new byte[16];
			using (RandomNumberGenerator random = RandomNumberGenerator.Create())
			{
				random.GetBytes(nonce);
			}
			string created = DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", System.Globalization.CultureInfo.InvariantCulture);
			byte[] tail = Encoding.UTF8.GetBytes(created + this.password);
			byte[] digestinput = new byte[nonce.Length + tail.Length];
			nonce.CopyTo(digestinput, 0);
			tail.CopyTo(digestinput, nonce.Length);
			string digest;
			using (SHA1 sha1 = SHA1.Create())
			{
				digest = Convert.ToBase64String(sha1.ComputeHash(digestinput));
			}
			this.append(token, "wsse", "Password", Security.WSSE, digest).SetAttribute("Type", PROFILE + "#PasswordDigest");
			this.append(token, "wsse", "Nonce", Security.WSSE, Convert.ToBase64String(nonce)).SetAttribute("EncodingType", BASE64BINARY);
			this.append(token, "wsu", "Created", Security.WSU, created);
			return token;
		}

		private XmlElement append(XmlElement parent, string prefix, string name, string ns, string text)
		{
			XmlElement element = parent.OwnerDocument.CreateElement(prefix, name, ns);
			element.InnerText = text;
			parent.AppendChild(element);
			return element;
		}
	}
}
