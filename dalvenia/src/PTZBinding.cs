/*
 * Client proxies for the PTZ operations, one class per service version, each turning a C# call
 * into a SOAP request through the inherited Invoke and InvokeAsync. A synchronous method sends its
 * arguments as an object array and casts entry 0 of the returned array to its result. The matching
 * Async method passes the same name and array plus a lambda that unpacks InvokeCompletedEventArgs
 * and raises the method's Completed event. The result-carrying EventArgs types expose typed
 * properties over getresult, and the trailing classes are the reply types that those results
 * deserialize into.
 */
using System.ComponentModel;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;
using System.Xml.Serialization;

// Proxies of the ONVIF PTZ service: PTZ for the first release's service (ver10 ptz.wsdl), PTZBinding
// for the current one (ver20 ptz.wsdl); SOAP 1.2, document/literal. Both raise their GetPresets,
// GetConfigurationOptions and GetConfigurations results with the same EventArgs types, so that one
// handler serves either proxy.
namespace dalvenia
{
	/// <summary>
	/// Binding of the first PTZ release: its SetPreset returns nothing, and its GotoPreset and
	/// RemovePreset send a PresetName alongside the PresetToken.
	/// </summary>
	[WebServiceBinding(Name = "PTZ", Namespace = cNamespaces.PTZ10)]
	public class PTZ : cGALVEFENWebServicesClientProtocol
	{
		/// <summary>
		/// Operations without a result use the stock AsyncCompletedEventHandler; the last three use
		/// this file's handler types so they can carry a typed Result.
		/// </summary>
		public event AsyncCompletedEventHandler ContinuousMoveCompleted;
		public event AsyncCompletedEventHandler SetPresetCompleted;
		public event AsyncCompletedEventHandler GotoPresetCompleted;
		public event AsyncCompletedEventHandler RemovePresetCompleted;
		public event GetPresetsCompletedEventHandler GetPresetsCompleted;
		public event GetConfigurationOptionsCompletedEventHandler GetConfigurationOptionsCompleted;
		public event GetConfigurationsCompletedEventHandler GetConfigurationsCompleted;

		public PTZ()
		{
			this.SoapVersion = SoapProtocolVersion.Soap12;
		}

		/// <summary>
		/// Declared public with new, hiding the inherited CancelAsync, so callers can cancel a
		/// pending Async call by passing the same userState object they gave it.
		/// </summary>
		public new void CancelAsync(object userState)
		{
			base.CancelAsync(userState);
		}

		/// <summary>
		/// Velocity and Timeout go into the request in this parameter order; Timeout is
		/// xsd:duration text such as PT1S, passed through as a string.
		/// </summary>
		[SoapDocumentMethod]
		public void ContinuousMove(string ProfileToken, PTZSpeed Velocity, [XmlElement(DataType = "duration")] string Timeout) { this.Invoke("ContinuousMove", new object[] { ProfileToken, Velocity, Timeout }); }

		/// <summary>
		/// Sends the same array as ContinuousMove; when the call ends, the lambda raises
		/// ContinuousMoveCompleted with the error, the cancel flag and userState, and does nothing
		/// if no handler is attached.
		/// </summary>
		public void ContinuousMoveAsync(string ProfileToken, PTZSpeed Velocity, string Timeout, object userState)
		{
			this.InvokeAsync("ContinuousMove", new object[] { ProfileToken, Velocity, Timeout }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.ContinuousMoveCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// The results array from Invoke is ignored because this release's SetPreset has no return
		/// value.
		/// </summary>
		[SoapDocumentMethod]
		public void SetPreset(string ProfileToken, string PresetName, string PresetToken) { this.Invoke("SetPreset", new object[] { ProfileToken, PresetName, PresetToken }); }

		public void SetPresetAsync(string ProfileToken, string PresetName, string PresetToken, object userState)
		{
			this.InvokeAsync("SetPreset", new object[] { ProfileToken, PresetName, PresetToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.SetPresetCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// PresetName and PresetToken both travel in the request, whereas PTZBinding.GotoPreset
		/// sends only the token.
		/// </summary>
		[SoapDocumentMethod]
		public void GotoPreset(string ProfileToken, string PresetName, string PresetToken, PTZSpeed Speed) { this.Invoke("GotoPreset", new object[] { ProfileToken, PresetName, PresetToken, Speed }); }

		public void GotoPresetAsync(string ProfileToken, string PresetName, string PresetToken, PTZSpeed Speed, object userState)
		{
			this.InvokeAsync("GotoPreset", new object[] { ProfileToken, PresetName, PresetToken, Speed }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GotoPresetCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void RemovePreset(string ProfileToken, string PresetName, string PresetToken) { this.Invoke("RemovePreset", new object[] { ProfileToken, PresetName, PresetToken }); }

		public void RemovePresetAsync(string ProfileToken, string PresetName, string PresetToken, object userState)
		{
			this.InvokeAsync("RemovePreset", new object[] { ProfileToken, PresetName, PresetToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.RemovePresetCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// XmlElement on the return value reads the reply's repeated Preset elements into the
		/// array, which arrives as entry 0 of Invoke's results.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Preset")]
		public PTZPreset[] GetPresets(string ProfileToken) { return (PTZPreset[])this.Invoke("GetPresets", new object[] { ProfileToken })[0]; }

		public void GetPresetsAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("GetPresets", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetPresetsCompleted?.Invoke(this, new GetPresetsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		[return: XmlElement("PTZConfigurationOptions")]
		public PTZConfigurationOptions GetConfigurationOptions(string ConfigurationToken) { return (PTZConfigurationOptions)this.Invoke("GetConfigurationOptions", new object[] { ConfigurationToken })[0]; }

		public void GetConfigurationOptionsAsync(string ConfigurationToken, object userState)
		{
			this.InvokeAsync("GetConfigurationOptions", new object[] { ConfigurationToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetConfigurationOptionsCompleted?.Invoke(this, new GetConfigurationOptionsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// The call has no request parameters, so Invoke gets an empty array; the reply's repeated
		/// PTZConfiguration elements become the returned array.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("PTZConfiguration")]
		public PTZConfiguration[] GetConfigurations() { return (PTZConfiguration[])this.Invoke("GetConfigurations", new object[0])[0]; }

		public void GetConfigurationsAsync(object userState)
		{
			this.InvokeAsync("GetConfigurations", new object[0], arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetConfigurationsCompleted?.Invoke(this, new GetConfigurationsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}
	}

	/// <summary>
	/// Binding of the current service; it differs from PTZ in SetPreset, which returns the preset
	/// token, and in GotoPreset and RemovePreset, which identify the preset by token alone.
	/// </summary>
	[WebServiceBinding(Name = "PTZBinding", Namespace = cNamespaces.PTZ20)]
	public class PTZBinding : cGALVEFENWebServicesClientProtocol
	{
		public event AsyncCompletedEventHandler ContinuousMoveCompleted;
		/// <summary>
		/// The only event whose handler type differs from PTZ's, because this SetPreset yields a
		/// token.
		/// </summary>
		public event SetPresetCompletedEventHandler1 SetPresetCompleted;
		public event AsyncCompletedEventHandler GotoPresetCompleted;
		public event AsyncCompletedEventHandler RemovePresetCompleted;
		public event GetPresetsCompletedEventHandler GetPresetsCompleted;
		public event GetConfigurationOptionsCompletedEventHandler GetConfigurationOptionsCompleted;
		public event GetConfigurationsCompletedEventHandler GetConfigurationsCompleted;

		public PTZBinding()
		{
			this.SoapVersion = SoapProtocolVersion.Soap12;
		}

		public new void CancelAsync(object userState)
		{
			base.CancelAsync(userState);
		}

		[SoapDocumentMethod]
		public void ContinuousMove(string ProfileToken, PTZSpeed Velocity, [XmlElement(DataType = "duration")] string Timeout) { this.Invoke("ContinuousMove", new object[] { ProfileToken, Velocity, Timeout }); }

		public void ContinuousMoveAsync(string ProfileToken, PTZSpeed Velocity, string Timeout, object userState)
		{
			this.InvokeAsync("ContinuousMove", new object[] { ProfileToken, Velocity, Timeout }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.ContinuousMoveCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// The reply's PresetToken element comes back as entry 0 of the results and is returned as
		/// a string.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("PresetToken")]
		public string SetPreset(string ProfileToken, string PresetName, string PresetToken) { return (string)this.Invoke("SetPreset", new object[] { ProfileToken, PresetName, PresetToken })[0]; }

		/// <summary>
		/// Wraps the results array in SetPresetCompletedEventArgs1, whose PresetToken property
		/// reads entry 0 through getresult.
		/// </summary>
		public void SetPresetAsync(string ProfileToken, string PresetName, string PresetToken, object userState)
		{
			this.InvokeAsync("SetPreset", new object[] { ProfileToken, PresetName, PresetToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.SetPresetCompleted?.Invoke(this, new SetPresetCompletedEventArgs1(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// Takes no PresetName, so the arguments array has three entries instead of PTZ's four; a
		/// caller moving from PTZ must drop that argument.
		/// </summary>
		[SoapDocumentMethod]
		public void GotoPreset(string ProfileToken, string PresetToken, PTZSpeed Speed) { this.Invoke("GotoPreset", new object[] { ProfileToken, PresetToken, Speed }); }

		public void GotoPresetAsync(string ProfileToken, string PresetToken, PTZSpeed Speed, object userState)
		{
			this.InvokeAsync("GotoPreset", new object[] { ProfileToken, PresetToken, Speed }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GotoPresetCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// Sends two arguments only; the preset is identified by PresetToken.
		/// </summary>
		[SoapDocumentMethod]
		public void RemovePreset(string ProfileToken, string PresetToken) { this.Invoke("RemovePreset", new object[] { ProfileToken, PresetToken }); }

		public void RemovePresetAsync(string ProfileToken, string PresetToken, object userState)
		{
			this.InvokeAsync("RemovePreset", new object[] { ProfileToken, PresetToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.RemovePresetCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		[return: XmlElement("Preset")]
		public PTZPreset[] GetPresets(string ProfileToken) { return (PTZPreset[])this.Invoke("GetPresets", new object[] { ProfileToken })[0]; }

		public void GetPresetsAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("GetPresets", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetPresetsCompleted?.Invoke(this, new GetPresetsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		[return: XmlElement("PTZConfigurationOptions")]
		public PTZConfigurationOptions GetConfigurationOptions(string ConfigurationToken) { return (PTZConfigurationOptions)this.Invoke("GetConfigurationOptions", new object[] { ConfigurationToken })[0]; }

		public void GetConfigurationOptionsAsync(string ConfigurationToken, object userState)
		{
			this.InvokeAsync("GetConfigurationOptions", new object[] { ConfigurationToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetConfigurationOptionsCompleted?.Invoke(this, new GetConfigurationOptionsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		[return: XmlElement("PTZConfiguration")]
		public PTZConfiguration[] GetConfigurations() { return (PTZConfiguration[])this.Invoke("GetConfigurations", new object[0])[0]; }

		public void GetConfigurationsAsync(object userState)
		{
			this.InvokeAsync("GetConfigurations", new object[0], arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetConfigurationsCompleted?.Invoke(this, new GetConfigurationsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}
	}

	/// <summary>
	/// Shared by both proxies, so one handler method can subscribe to GetPresetsCompleted on either
	/// class.
	/// </summary>
	public delegate void GetPresetsCompletedEventHandler(object sender, GetPresetsCompletedEventArgs e);

	/// <summary>
	/// Result casts entry 0 of the completed call's results, read through getresult, to the same
	/// array type that the synchronous GetPresets returns.
	/// </summary>
	public class GetPresetsCompletedEventArgs : cCompletedEventArgs
	{
		public GetPresetsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		public PTZPreset[] Result { get { return (PTZPreset[])this.getresult(0); } }
	}

	public delegate void GetConfigurationOptionsCompletedEventHandler(object sender, GetConfigurationOptionsCompletedEventArgs e);

	public class GetConfigurationOptionsCompletedEventArgs : cCompletedEventArgs
	{
		public GetConfigurationOptionsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		public PTZConfigurationOptions Result { get { return (PTZConfigurationOptions)this.getresult(0); } }
	}

	public delegate void GetConfigurationsCompletedEventHandler(object sender, GetConfigurationsCompletedEventArgs e);

	public class GetConfigurationsCompletedEventArgs : cCompletedEventArgs
	{
		public GetConfigurationsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		public PTZConfiguration[] Result { get { return (PTZConfiguration[])this.getresult(0); } }
	}
	/// <summary>
	/// Used only by PTZBinding, because only the current service's SetPreset returns a result.
	/// </summary>
	public delegate void SetPresetCompletedEventHandler1(object sender, SetPresetCompletedEventArgs1 e);

	public class SetPresetCompletedEventArgs1 : cCompletedEventArgs
	{
		public SetPresetCompletedEventArgs1(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		public string PresetToken { get { return (string)this.getresult(0); } }
	}


	/// <summary>
	/// The token attribute is the value GotoPreset and RemovePreset take as PresetToken; child
	/// elements other than Name are kept in Any.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class PTZPreset
	{
		public string Name;
		[XmlAnyElement]
		public XmlElement[] Any;
		[XmlAttribute]
		public string token;
	}

	/// <summary>
	/// Reply of GetConfigurationOptions: the supported speed spaces and the allowed timeout range,
	/// both kept as the XML carries them.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class PTZConfigurationOptions
	{
		public PTZSpaces Spaces;
		public DurationRange PTZTimeout;
	}

	/// <summary>
	/// Each space list is written as repeated elements with no wrapper, one per entry; a null array
	/// writes none.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class PTZSpaces
	{
		[XmlElement("PanTiltSpeedSpace")]
		public Space1DDescription[] PanTiltSpeedSpace;
		[XmlElement("ZoomSpeedSpace")]
		public Space1DDescription[] ZoomSpeedSpace;
	}

	/// <summary>
	/// Min and Max stay xsd:duration strings such as PT1S and PT60S, so comparing them means
	/// parsing them first.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class DurationRange
	{
		[XmlElement(DataType = "duration")]
		public string Min;
		[XmlElement(DataType = "duration")]
		public string Max;
	}
}
