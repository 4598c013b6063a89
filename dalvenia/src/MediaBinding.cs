/*
 * Each operation is a one-line synchronous method that passes its arguments to the inherited
 * Invoke and casts slot 0 of the reply. Each also has an Async twin that sends the same array
 * through InvokeAsync and raises one named event from its callback, passing the caller's userState
 * through. Profiles are the hub: GetProfiles and GetProfile read them, CreateProfile and
 * DeleteProfile manage them, and the GetCompatible calls list configurations that fit a profile
 * token. The Add and Remove calls attach or detach a configuration on a profile. GetStreamUri
 * turns a profile token and a StreamSetup into a MediaUri. The closing types shape stream setup,
 * stream URIs and encoder options for the XmlSerializer.
 */
using System.ComponentModel;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;
using System.Xml.Serialization;

// Proxy of the ONVIF media service (ver10 media.wsdl, SOAP 1.2, document/literal), with the
// operations and types that the program calls.
namespace dalvenia
{
	/// <summary>
	/// Every SoapDocumentMethod here uses defaults, so the request wrapper and parameter elements
	/// take the C# method and parameter names in the MEDIA namespace. Renaming a parameter such as
	/// ProfileToken changes the element sent.
	/// </summary>
	[WebServiceBinding(Name = "MediaBinding", Namespace = cNamespaces.MEDIA)]
	public class MediaBinding : cGALVEFENWebServicesClientProtocol
	{
		/// <summary>
		/// One event per Async method. The fifteen operations that return data use typed handlers
		/// whose args expose Result. The fourteen void operations use AsyncCompletedEventHandler,
		/// so their handlers see only Error, Cancelled and UserState.
		/// </summary>
		public event GetProfilesCompletedEventHandler GetProfilesCompleted;
		public event GetAudioSourceConfigurationsCompletedEventHandler GetAudioSourceConfigurationsCompleted;
		public event GetStreamUriCompletedEventHandler GetStreamUriCompleted;
		public event CreateProfileCompletedEventHandler CreateProfileCompleted;
		public event AsyncCompletedEventHandler DeleteProfileCompleted;
		public event GetProfileCompletedEventHandler GetProfileCompleted;
		public event GetCompatibleVideoSourceConfigurationsCompletedEventHandler GetCompatibleVideoSourceConfigurationsCompleted;
		public event GetVideoSourceConfigurationsCompletedEventHandler GetVideoSourceConfigurationsCompleted;
		public event GetCompatibleVideoEncoderConfigurationsCompletedEventHandler GetCompatibleVideoEncoderConfigurationsCompleted;
		public event GetVideoEncoderConfigurationsCompletedEventHandler GetVideoEncoderConfigurationsCompleted;
		public event GetCompatibleAudioSourceConfigurationsCompletedEventHandler GetCompatibleAudioSourceConfigurationsCompleted;
		public event GetCompatibleAudioEncoderConfigurationsCompletedEventHandler GetCompatibleAudioEncoderConfigurationsCompleted;
		public event GetAudioEncoderConfigurationsCompletedEventHandler GetAudioEncoderConfigurationsCompleted;
		public event GetCompatibleVideoAnalyticsConfigurationsCompletedEventHandler GetCompatibleVideoAnalyticsConfigurationsCompleted;
		public event GetVideoAnalyticsConfigurationsCompletedEventHandler GetVideoAnalyticsConfigurationsCompleted;
		public event GetVideoEncoderConfigurationOptionsCompletedEventHandler GetVideoEncoderConfigurationOptionsCompleted;
		public event AsyncCompletedEventHandler AddVideoSourceConfigurationCompleted;
		public event AsyncCompletedEventHandler RemoveVideoSourceConfigurationCompleted;
		public event AsyncCompletedEventHandler AddVideoEncoderConfigurationCompleted;
		public event AsyncCompletedEventHandler RemoveVideoEncoderConfigurationCompleted;
		public event AsyncCompletedEventHandler AddAudioSourceConfigurationCompleted;
		public event AsyncCompletedEventHandler RemoveAudioSourceConfigurationCompleted;
		public event AsyncCompletedEventHandler AddAudioEncoderConfigurationCompleted;
		public event AsyncCompletedEventHandler RemoveAudioEncoderConfigurationCompleted;
		public event AsyncCompletedEventHandler AddPTZConfigurationCompleted;
		public event AsyncCompletedEventHandler RemovePTZConfigurationCompleted;
		public event AsyncCompletedEventHandler AddVideoAnalyticsConfigurationCompleted;
		public event AsyncCompletedEventHandler RemoveVideoAnalyticsConfigurationCompleted;
		public event AsyncCompletedEventHandler SetVideoEncoderConfigurationCompleted;

		public MediaBinding()
		{
			// Set before any call, so every request from this instance uses the SOAP 1.2 envelope.
			this.SoapVersion = SoapProtocolVersion.Soap12;
		}

		/// <summary>
		/// Every Async method here takes a userState, so any pending call can be cancelled by
		/// passing back the same object. This method only forwards to the base.
		/// </summary>
		public new void CancelAsync(object userState)
		{
			base.CancelAsync(userState);
		}

		/// <summary>
		/// The repeated Profiles elements of the reply are gathered into one array at slot 0.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Profiles")]
		public Profile[] GetProfiles() { return (Profile[])this.Invoke("GetProfiles", new object[0])[0]; }

		public void GetProfilesAsync(object userState)
		{
			// The lambda casts the completion object to InvokeCompletedEventArgs and copies its
			// Results, Error, Cancelled and UserState into the typed args. With no subscriber, the
			// ?. call drops the reply.
			this.InvokeAsync("GetProfiles", new object[0], arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetProfilesCompleted?.Invoke(this, new GetProfilesCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// Takes no argument, so it is not tied to a profile, unlike
		/// GetCompatibleAudioSourceConfigurations, which filters by a profile token.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Configurations")]
		public AudioSourceConfiguration[] GetAudioSourceConfigurations() { return (AudioSourceConfiguration[])this.Invoke("GetAudioSourceConfigurations", new object[0])[0]; }

		public void GetAudioSourceConfigurationsAsync(object userState)
		{
			this.InvokeAsync("GetAudioSourceConfigurations", new object[0], arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetAudioSourceConfigurationsCompleted?.Invoke(this, new GetAudioSourceConfigurationsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// StreamSetup is written before ProfileToken, following the array order. For example,
		/// Stream = RTPUnicast with Transport.Protocol = RTSP goes out as the texts RTP-Unicast and
		/// RTSP. The reply's MediaUri element is slot 0.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("MediaUri")]
		public MediaUri GetStreamUri(StreamSetup StreamSetup, string ProfileToken) { return (MediaUri)this.Invoke("GetStreamUri", new object[] { StreamSetup, ProfileToken })[0]; }

		/// <summary>
		/// Same argument order as GetStreamUri; the MediaUri arrives as the event's Result.
		/// </summary>
		public void GetStreamUriAsync(StreamSetup StreamSetup, string ProfileToken, object userState)
		{
			this.InvokeAsync("GetStreamUri", new object[] { StreamSetup, ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetStreamUriCompleted?.Invoke(this, new GetStreamUriCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// Name is written before Token. The Profile returned at slot 0 is the object the caller
		/// reads the new profile's token from.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Profile")]
		public Profile CreateProfile(string Name, string Token) { return (Profile)this.Invoke("CreateProfile", new object[] { Name, Token })[0]; }

		public void CreateProfileAsync(string Name, string Token, object userState)
		{
			this.InvokeAsync("CreateProfile", new object[] { Name, Token }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.CreateProfileCompleted?.Invoke(this, new CreateProfileCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// No reply data is read, and Invoke's result is discarded, so success shows only as the
		/// absence of an exception.
		/// </summary>
		[SoapDocumentMethod]
		public void DeleteProfile(string ProfileToken) { this.Invoke("DeleteProfile", new object[] { ProfileToken }); }

		public void DeleteProfileAsync(string ProfileToken, object userState)
		{
			// Builds plain AsyncCompletedEventArgs, so a failure reaches the handler only through
			// e.Error.
			this.InvokeAsync("DeleteProfile", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.DeleteProfileCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// Fetches one profile by its token; slot 0 holds its Profile element.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Profile")]
		public Profile GetProfile(string ProfileToken) { return (Profile)this.Invoke("GetProfile", new object[] { ProfileToken })[0]; }

		public void GetProfileAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("GetProfile", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetProfileCompleted?.Invoke(this, new GetProfileCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// A GetCompatible call filters by a profile token, while the matching Get call without
		/// arguments is not tied to a profile. Both read repeated Configurations elements into the
		/// array at slot 0.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Configurations")]
		public VideoSourceConfiguration[] GetCompatibleVideoSourceConfigurations(string ProfileToken) { return (VideoSourceConfiguration[])this.Invoke("GetCompatibleVideoSourceConfigurations", new object[] { ProfileToken })[0]; }

		/// <summary>
		/// ProfileToken and userState are kept separate: only ProfileToken goes into the request,
		/// and userState reaches the event unchanged.
		/// </summary>
		public void GetCompatibleVideoSourceConfigurationsAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("GetCompatibleVideoSourceConfigurations", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetCompatibleVideoSourceConfigurationsCompleted?.Invoke(this, new GetCompatibleVideoSourceConfigurationsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		[return: XmlElement("Configurations")]
		public VideoSourceConfiguration[] GetVideoSourceConfigurations() { return (VideoSourceConfiguration[])this.Invoke("GetVideoSourceConfigurations", new object[0])[0]; }

		public void GetVideoSourceConfigurationsAsync(object userState)
		{
			this.InvokeAsync("GetVideoSourceConfigurations", new object[0], arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetVideoSourceConfigurationsCompleted?.Invoke(this, new GetVideoSourceConfigurationsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// Same shape for video encoder configurations. The profile token passed here is the one
		/// later given to AddVideoEncoderConfiguration alongside a chosen configuration's token.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Configurations")]
		public VideoEncoderConfiguration[] GetCompatibleVideoEncoderConfigurations(string ProfileToken) { return (VideoEncoderConfiguration[])this.Invoke("GetCompatibleVideoEncoderConfigurations", new object[] { ProfileToken })[0]; }

		public void GetCompatibleVideoEncoderConfigurationsAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("GetCompatibleVideoEncoderConfigurations", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetCompatibleVideoEncoderConfigurationsCompleted?.Invoke(this, new GetCompatibleVideoEncoderConfigurationsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// Returns the video encoder configurations without a profile filter; each array item maps
		/// one Configurations element.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Configurations")]
		public VideoEncoderConfiguration[] GetVideoEncoderConfigurations() { return (VideoEncoderConfiguration[])this.Invoke("GetVideoEncoderConfigurations", new object[0])[0]; }

		public void GetVideoEncoderConfigurationsAsync(object userState)
		{
			this.InvokeAsync("GetVideoEncoderConfigurations", new object[0], arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetVideoEncoderConfigurationsCompleted?.Invoke(this, new GetVideoEncoderConfigurationsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// Audio source counterpart of GetCompatibleVideoSourceConfigurations, with the same
		/// profile-token filter and slot 0 array.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Configurations")]
		public AudioSourceConfiguration[] GetCompatibleAudioSourceConfigurations(string ProfileToken) { return (AudioSourceConfiguration[])this.Invoke("GetCompatibleAudioSourceConfigurations", new object[] { ProfileToken })[0]; }

		public void GetCompatibleAudioSourceConfigurationsAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("GetCompatibleAudioSourceConfigurations", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetCompatibleAudioSourceConfigurationsCompleted?.Invoke(this, new GetCompatibleAudioSourceConfigurationsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// Audio encoder configurations that fit the given profile; the result is empty or null
		/// depending on what the serializer makes of a reply with no Configurations elements.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Configurations")]
		public AudioEncoderConfiguration[] GetCompatibleAudioEncoderConfigurations(string ProfileToken) { return (AudioEncoderConfiguration[])this.Invoke("GetCompatibleAudioEncoderConfigurations", new object[] { ProfileToken })[0]; }

		public void GetCompatibleAudioEncoderConfigurationsAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("GetCompatibleAudioEncoderConfigurations", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetCompatibleAudioEncoderConfigurationsCompleted?.Invoke(this, new GetCompatibleAudioEncoderConfigurationsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// Unfiltered list of audio encoder configurations.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Configurations")]
		public AudioEncoderConfiguration[] GetAudioEncoderConfigurations() { return (AudioEncoderConfiguration[])this.Invoke("GetAudioEncoderConfigurations", new object[0])[0]; }

		public void GetAudioEncoderConfigurationsAsync(object userState)
		{
			this.InvokeAsync("GetAudioEncoderConfigurations", new object[0], arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetAudioEncoderConfigurationsCompleted?.Invoke(this, new GetAudioEncoderConfigurationsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// Analytics configurations that fit the given profile token.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Configurations")]
		public VideoAnalyticsConfiguration[] GetCompatibleVideoAnalyticsConfigurations(string ProfileToken) { return (VideoAnalyticsConfiguration[])this.Invoke("GetCompatibleVideoAnalyticsConfigurations", new object[] { ProfileToken })[0]; }

		public void GetCompatibleVideoAnalyticsConfigurationsAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("GetCompatibleVideoAnalyticsConfigurations", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetCompatibleVideoAnalyticsConfigurationsCompleted?.Invoke(this, new GetCompatibleVideoAnalyticsConfigurationsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// Unfiltered list of analytics configurations.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Configurations")]
		public VideoAnalyticsConfiguration[] GetVideoAnalyticsConfigurations() { return (VideoAnalyticsConfiguration[])this.Invoke("GetVideoAnalyticsConfigurations", new object[0])[0]; }

		public void GetVideoAnalyticsConfigurationsAsync(object userState)
		{
			this.InvokeAsync("GetVideoAnalyticsConfigurations", new object[0], arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetVideoAnalyticsConfigurationsCompleted?.Invoke(this, new GetVideoAnalyticsConfigurationsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		/// <summary>
		/// ConfigurationToken is written first and ProfileToken second. The Options element becomes
		/// VideoEncoderConfigurationOptions, whose per-codec members stay null for codecs the reply
		/// leaves out.
		/// </summary>
		[SoapDocumentMethod]
		[return: XmlElement("Options")]
		public VideoEncoderConfigurationOptions GetVideoEncoderConfigurationOptions(string ConfigurationToken, string ProfileToken) { return (VideoEncoderConfigurationOptions)this.Invoke("GetVideoEncoderConfigurationOptions", new object[] { ConfigurationToken, ProfileToken })[0]; }

		public void GetVideoEncoderConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken, object userState)
		{
			// Argument order matches the synchronous call; the options arrive as the event's
			// Result.
			this.InvokeAsync("GetVideoEncoderConfigurationOptions", new object[] { ConfigurationToken, ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetVideoEncoderConfigurationOptionsCompleted?.Invoke(this, new GetVideoEncoderConfigurationOptionsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void AddVideoSourceConfiguration(string ProfileToken, string ConfigurationToken) { this.Invoke("AddVideoSourceConfiguration", new object[] { ProfileToken, ConfigurationToken }); }

		public void AddVideoSourceConfigurationAsync(string ProfileToken, string ConfigurationToken, object userState)
		{
			this.InvokeAsync("AddVideoSourceConfiguration", new object[] { ProfileToken, ConfigurationToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.AddVideoSourceConfigurationCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void RemoveVideoSourceConfiguration(string ProfileToken) { this.Invoke("RemoveVideoSourceConfiguration", new object[] { ProfileToken }); }

		public void RemoveVideoSourceConfigurationAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("RemoveVideoSourceConfiguration", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.RemoveVideoSourceConfigurationCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void AddVideoEncoderConfiguration(string ProfileToken, string ConfigurationToken) { this.Invoke("AddVideoEncoderConfiguration", new object[] { ProfileToken, ConfigurationToken }); }

		public void AddVideoEncoderConfigurationAsync(string ProfileToken, string ConfigurationToken, object userState)
		{
			this.InvokeAsync("AddVideoEncoderConfiguration", new object[] { ProfileToken, ConfigurationToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.AddVideoEncoderConfigurationCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void RemoveVideoEncoderConfiguration(string ProfileToken) { this.Invoke("RemoveVideoEncoderConfiguration", new object[] { ProfileToken }); }

		public void RemoveVideoEncoderConfigurationAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("RemoveVideoEncoderConfiguration", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.RemoveVideoEncoderConfigurationCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void AddAudioSourceConfiguration(string ProfileToken, string ConfigurationToken) { this.Invoke("AddAudioSourceConfiguration", new object[] { ProfileToken, ConfigurationToken }); }

		public void AddAudioSourceConfigurationAsync(string ProfileToken, string ConfigurationToken, object userState)
		{
			this.InvokeAsync("AddAudioSourceConfiguration", new object[] { ProfileToken, ConfigurationToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.AddAudioSourceConfigurationCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void RemoveAudioSourceConfiguration(string ProfileToken) { this.Invoke("RemoveAudioSourceConfiguration", new object[] { ProfileToken }); }

		public void RemoveAudioSourceConfigurationAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("RemoveAudioSourceConfiguration", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.RemoveAudioSourceConfigurationCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void AddAudioEncoderConfiguration(string ProfileToken, string ConfigurationToken) { this.Invoke("AddAudioEncoderConfiguration", new object[] { ProfileToken, ConfigurationToken }); }

		public void AddAudioEncoderConfigurationAsync(string ProfileToken, string ConfigurationToken, object userState)
		{
			this.InvokeAsync("AddAudioEncoderConfiguration", new object[] { ProfileToken, ConfigurationToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.AddAudioEncoderConfigurationCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void RemoveAudioEncoderConfiguration(string ProfileToken) { this.Invoke("RemoveAudioEncoderConfiguration", new object[] { ProfileToken }); }

		public void RemoveAudioEncoderConfigurationAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("RemoveAudioEncoderConfiguration", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.RemoveAudioEncoderConfigurationCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void AddPTZConfiguration(string ProfileToken, string ConfigurationToken) { this.Invoke("AddPTZConfiguration", new object[] { ProfileToken, ConfigurationToken }); }

		public void AddPTZConfigurationAsync(string ProfileToken, string ConfigurationToken, object userState)
		{
			this.InvokeAsync("AddPTZConfiguration", new object[] { ProfileToken, ConfigurationToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.AddPTZConfigurationCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void RemovePTZConfiguration(string ProfileToken) { this.Invoke("RemovePTZConfiguration", new object[] { ProfileToken }); }

		public void RemovePTZConfigurationAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("RemovePTZConfiguration", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.RemovePTZConfigurationCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void AddVideoAnalyticsConfiguration(string ProfileToken, string ConfigurationToken) { this.Invoke("AddVideoAnalyticsConfiguration", new object[] { ProfileToken, ConfigurationToken }); }

		public void AddVideoAnalyticsConfigurationAsync(string ProfileToken, string ConfigurationToken, object userState)
		{
			this.InvokeAsync("AddVideoAnalyticsConfiguration", new object[] { ProfileToken, ConfigurationToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.AddVideoAnalyticsConfigurationCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void RemoveVideoAnalyticsConfiguration(string ProfileToken) { this.Invoke("RemoveVideoAnalyticsConfiguration", new object[] { ProfileToken }); }

		public void RemoveVideoAnalyticsConfigurationAsync(string ProfileToken, object userState)
		{
			this.InvokeAsync("RemoveVideoAnalyticsConfiguration", new object[] { ProfileToken }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.RemoveVideoAnalyticsConfigurationCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void SetVideoEncoderConfiguration(VideoEncoderConfiguration Configuration, bool ForcePersistence) { this.Invoke("SetVideoEncoderConfiguration", new object[] { Configuration, ForcePersistence }); }

		public void SetVideoEncoderConfigurationAsync(VideoEncoderConfiguration Configuration, bool ForcePersistence, object userState)
		{
			// Completion carries no data, so the handler reads only Error, Cancelled and
			// UserState.
			this.InvokeAsync("SetVideoEncoderConfiguration", new object[] { Configuration, ForcePersistence }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.SetVideoEncoderConfigurationCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}
	}

	public delegate void GetProfilesCompletedEventHandler(object sender, GetProfilesCompletedEventArgs e);

	public class GetProfilesCompletedEventArgs : cCompletedEventArgs
	{
		public GetProfilesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// Result casts what getresult returns for index 0, the slot GetProfiles returns. The cast
		/// runs on each read, not once.
		/// </summary>
		public Profile[] Result { get { return (Profile[])this.getresult(0); } }
	}

	public delegate void GetAudioSourceConfigurationsCompletedEventHandler(object sender, GetAudioSourceConfigurationsCompletedEventArgs e);

	public class GetAudioSourceConfigurationsCompletedEventArgs : cCompletedEventArgs
	{
		public GetAudioSourceConfigurationsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// Index 0, as in the synchronous GetAudioSourceConfigurations.
		/// </summary>
		public AudioSourceConfiguration[] Result { get { return (AudioSourceConfiguration[])this.getresult(0); } }
	}

	public delegate void GetStreamUriCompletedEventHandler(object sender, GetStreamUriCompletedEventArgs e);

	public class GetStreamUriCompletedEventArgs : cCompletedEventArgs
	{
		public GetStreamUriCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// The stream URI reply, from index 0.
		/// </summary>
		public MediaUri Result { get { return (MediaUri)this.getresult(0); } }
	}

	public delegate void CreateProfileCompletedEventHandler(object sender, CreateProfileCompletedEventArgs e);

	public class CreateProfileCompletedEventArgs : cCompletedEventArgs
	{
		public CreateProfileCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// The created profile, from index 0.
		/// </summary>
		public Profile Result { get { return (Profile)this.getresult(0); } }
	}

	public delegate void GetProfileCompletedEventHandler(object sender, GetProfileCompletedEventArgs e);

	public class GetProfileCompletedEventArgs : cCompletedEventArgs
	{
		public GetProfileCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// The single profile fetched by token, from index 0.
		/// </summary>
		public Profile Result { get { return (Profile)this.getresult(0); } }
	}

	public delegate void GetCompatibleVideoSourceConfigurationsCompletedEventHandler(object sender, GetCompatibleVideoSourceConfigurationsCompletedEventArgs e);

	public class GetCompatibleVideoSourceConfigurationsCompletedEventArgs : cCompletedEventArgs
	{
		public GetCompatibleVideoSourceConfigurationsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// Compatible video source configurations, from index 0.
		/// </summary>
		public VideoSourceConfiguration[] Result { get { return (VideoSourceConfiguration[])this.getresult(0); } }
	}

	public delegate void GetVideoSourceConfigurationsCompletedEventHandler(object sender, GetVideoSourceConfigurationsCompletedEventArgs e);

	public class GetVideoSourceConfigurationsCompletedEventArgs : cCompletedEventArgs
	{
		public GetVideoSourceConfigurationsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// All video source configurations, from index 0.
		/// </summary>
		public VideoSourceConfiguration[] Result { get { return (VideoSourceConfiguration[])this.getresult(0); } }
	}

	public delegate void GetCompatibleVideoEncoderConfigurationsCompletedEventHandler(object sender, GetCompatibleVideoEncoderConfigurationsCompletedEventArgs e);

	public class GetCompatibleVideoEncoderConfigurationsCompletedEventArgs : cCompletedEventArgs
	{
		public GetCompatibleVideoEncoderConfigurationsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// Compatible video encoder configurations, from index 0.
		/// </summary>
		public VideoEncoderConfiguration[] Result { get { return (VideoEncoderConfiguration[])this.getresult(0); } }
	}

	public delegate void GetVideoEncoderConfigurationsCompletedEventHandler(object sender, GetVideoEncoderConfigurationsCompletedEventArgs e);

	public class GetVideoEncoderConfigurationsCompletedEventArgs : cCompletedEventArgs
	{
		public GetVideoEncoderConfigurationsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// All video encoder configurations, from index 0.
		/// </summary>
		public VideoEncoderConfiguration[] Result { get { return (VideoEncoderConfiguration[])this.getresult(0); } }
	}

	public delegate void GetCompatibleAudioSourceConfigurationsCompletedEventHandler(object sender, GetCompatibleAudioSourceConfigurationsCompletedEventArgs e);

	public class GetCompatibleAudioSourceConfigurationsCompletedEventArgs : cCompletedEventArgs
	{
		public GetCompatibleAudioSourceConfigurationsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// Compatible audio source configurations, from index 0.
		/// </summary>
		public AudioSourceConfiguration[] Result { get { return (AudioSourceConfiguration[])this.getresult(0); } }
	}

	public delegate void GetCompatibleAudioEncoderConfigurationsCompletedEventHandler(object sender, GetCompatibleAudioEncoderConfigurationsCompletedEventArgs e);

	public class GetCompatibleAudioEncoderConfigurationsCompletedEventArgs : cCompletedEventArgs
	{
		public GetCompatibleAudioEncoderConfigurationsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// Compatible audio encoder configurations, from index 0.
		/// </summary>
		public AudioEncoderConfiguration[] Result { get { return (AudioEncoderConfiguration[])this.getresult(0); } }
	}

	public delegate void GetAudioEncoderConfigurationsCompletedEventHandler(object sender, GetAudioEncoderConfigurationsCompletedEventArgs e);

	public class GetAudioEncoderConfigurationsCompletedEventArgs : cCompletedEventArgs
	{
		public GetAudioEncoderConfigurationsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// All audio encoder configurations, from index 0.
		/// </summary>
		public AudioEncoderConfiguration[] Result { get { return (AudioEncoderConfiguration[])this.getresult(0); } }
	}

	public delegate void GetCompatibleVideoAnalyticsConfigurationsCompletedEventHandler(object sender, GetCompatibleVideoAnalyticsConfigurationsCompletedEventArgs e);

	public class GetCompatibleVideoAnalyticsConfigurationsCompletedEventArgs : cCompletedEventArgs
	{
		public GetCompatibleVideoAnalyticsConfigurationsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// Compatible analytics configurations, from index 0.
		/// </summary>
		public VideoAnalyticsConfiguration[] Result { get { return (VideoAnalyticsConfiguration[])this.getresult(0); } }
	}

	public delegate void GetVideoAnalyticsConfigurationsCompletedEventHandler(object sender, GetVideoAnalyticsConfigurationsCompletedEventArgs e);

	public class GetVideoAnalyticsConfigurationsCompletedEventArgs : cCompletedEventArgs
	{
		public GetVideoAnalyticsConfigurationsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// All analytics configurations, from index 0.
		/// </summary>
		public VideoAnalyticsConfiguration[] Result { get { return (VideoAnalyticsConfiguration[])this.getresult(0); } }
	}

	public delegate void GetVideoEncoderConfigurationOptionsCompletedEventHandler(object sender, GetVideoEncoderConfigurationOptionsCompletedEventArgs e);

	public class GetVideoEncoderConfigurationOptionsCompletedEventArgs : cCompletedEventArgs
	{
		public GetVideoEncoderConfigurationOptionsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// The encoder options object, from index 0.
		/// </summary>
		public VideoEncoderConfigurationOptions Result { get { return (VideoEncoderConfigurationOptions)this.getresult(0); } }
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class StreamSetup
	{
		/// <summary>
		/// Stream and Transport are written first in field order. Any and AnyAttr carry extension
		/// elements and attributes unchanged in both directions.
		/// </summary>
		public StreamType Stream;
		public Transport Transport;
		[XmlAnyElement]
		public XmlElement[] Any;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public enum StreamType
	{
		/// <summary>
		/// XmlEnum maps the member to the hyphenated wire text, so RTPUnicast is written and read
		/// as RTP-Unicast.
		/// </summary>
		[XmlEnum("RTP-Unicast")]
		RTPUnicast,
		[XmlEnum("RTP-Multicast")]
		RTPMulticast
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class Transport
	{
		public TransportProtocol Protocol;
		/// <summary>
		/// Transport nests through Tunnel to form a chain; a null Tunnel ends it, and each level is
		/// written as its own nested element.
		/// </summary>
		public Transport Tunnel;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public enum TransportProtocol
	{
		/// <summary>
		/// Member names are the wire strings for Protocol.
		/// </summary>
		UDP,
		TCP,
		RTSP,
		HTTP
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class MediaUri
	{
		/// <summary>
		/// The URI stays a string. The two booleans that follow describe when it stops working, and
		/// Timeout is an unparsed duration string such as PT0S.
		/// </summary>
		[XmlElement(DataType = "anyURI")]
		public string Uri;
		public bool InvalidAfterConnect;
		public bool InvalidAfterReboot;
		[XmlElement(DataType = "duration")]
		public string Timeout;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class VideoEncoderConfigurationOptions
	{
		/// <summary>
		/// QualityRange, then one options object per codec; XmlSerializer leaves a member null when
		/// its element is absent.
		/// </summary>
		public IntRange QualityRange;
		public JpegOptions JPEG;
		public Mpeg4Options MPEG4;
		public H264Options H264;
		public ExtensionType Extension;
		/// <summary>
		/// Unknown attributes on the Options element are kept here.
		/// </summary>
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class IntRange
	{
		/// <summary>
		/// Plain ints, read as given; nothing checks that Min is not above Max.
		/// </summary>
		public int Min;
		public int Max;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class JpegOptions
	{
		/// <summary>
		/// Each ResolutionsAvailable element becomes one array item with no wrapping element, so a
		/// reply listing three resolutions yields three items.
		/// </summary>
		[XmlElement("ResolutionsAvailable")]
		public VideoResolution[] ResolutionsAvailable;
		public IntRange FrameRateRange;
		public IntRange EncodingIntervalRange;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class Mpeg4Options
	{
		[XmlElement("ResolutionsAvailable")]
		public VideoResolution[] ResolutionsAvailable;
		/// <summary>
		/// Mpeg4Options adds a GOV length range and supported profiles to the fields JpegOptions
		/// has.
		/// </summary>
		public IntRange GovLengthRange;
		public IntRange FrameRateRange;
		public IntRange EncodingIntervalRange;
		[XmlElement("Mpeg4ProfilesSupported")]
		public Mpeg4Profile[] Mpeg4ProfilesSupported;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class H264Options
	{
		[XmlElement("ResolutionsAvailable")]
		public VideoResolution[] ResolutionsAvailable;
		public IntRange GovLengthRange;
		public IntRange FrameRateRange;
		public IntRange EncodingIntervalRange;
		/// <summary>
		/// H264Options matches Mpeg4Options field for field, except that the profiles list holds
		/// H264Profile values from repeated H264ProfilesSupported elements.
		/// </summary>
		[XmlElement("H264ProfilesSupported")]
		public H264Profile[] H264ProfilesSupported;
	}
}
