/*
 * Every operation has the same shape. A synchronous method passes its arguments as an object array
 * to the inherited Invoke and casts the reply slots back: the return value comes first, then each
 * out parameter in order. For the four operations that have one, an Async twin sends the same
 * array through InvokeAsync, and its callback wraps the completion data in typed args and raises
 * the matching event. The classes after the proxy are XmlSerializer shapes for request and
 * response bodies, so their field names, attribute arguments and enum member names are the wire
 * format.
 */
using System.ComponentModel;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;
using System.Xml.Serialization;

// Proxy of the ONVIF device management service (ver10 devicemgmt.wsdl, SOAP 1.2, document/literal),
// with the operations and types that the program calls.
namespace dalvenia
{
	/// <summary>
	/// Every SoapDocumentMethod here uses defaults, so the framework builds each request's action,
	/// wrapper element and parameter element names from this namespace and the C# method and
	/// parameter names. Renaming a parameter changes the XML sent.
	/// </summary>
	[WebServiceBinding(Name = "DeviceBinding", Namespace = cNamespaces.DEVICE)]
	public class DeviceBinding : cGALVEFENWebServicesClientProtocol
	{
		/// <summary>
		/// Each event is raised from the callback of its Async method. With no subscriber, the ?.
		/// call drops the reply silently. The two operations that return no data use the plain
		/// AsyncCompletedEventHandler, so their handlers see only Error, Cancelled and UserState.
		/// </summary>
		public event GetSystemDateAndTimeCompletedEventHandler GetSystemDateAndTimeCompleted;
		public event AsyncCompletedEventHandler SetSystemDateAndTimeCompleted;
		public event GetRelayOutputsCompletedEventHandler GetRelayOutputsCompleted;
		public event AsyncCompletedEventHandler SetRelayOutputStateCompleted;

		public DeviceBinding()
		{
			// Set before any call is made, so every request from this instance uses the SOAP 1.2
			// envelope.
			this.SoapVersion = SoapProtocolVersion.Soap12;
		}

		/// <summary>
		/// Re-declared as public with new, so code outside the proxy can cancel a pending Async
		/// call by passing the same userState object it gave that call. The method only forwards to
		/// the base.
		/// </summary>
		public new void CancelAsync(object userState)
		{
			base.CancelAsync(userState);
		}

		[SoapDocumentMethod]
		public void CreateUsers([XmlElement("User")] User[] User)
		{
			// The XmlElement attribute on the parameter writes each array item as its own User
			// element directly inside the request wrapper, with no enclosing array element. No
			// reply data is read.
			this.Invoke("CreateUsers", new object[] { User });
		}

		[SoapDocumentMethod]
		[return: XmlElement("Manufacturer")]
		public string GetDeviceInformation(out string Model, out string FirmwareVersion, out string SerialNumber, out string HardwareId)
		{
			// The slot indexes follow the signature. Slot 0 is the return value, Manufacturer, and
			// slots 1 to 4 follow the out parameters in declaration order, so results[3] is
			// SerialNumber. Reordering the out parameters shifts these indexes.
			object[] results = this.Invoke("GetDeviceInformation", new object[0]);
			Model = (string)results[1];
			FirmwareVersion = (string)results[2];
			SerialNumber = (string)results[3];
			HardwareId = (string)results[4];
			return (string)results[0];
		}

		[SoapDocumentMethod]
		[return: XmlElement("Capabilities")]
		public Capabilities GetCapabilities([XmlElement("Category")] CapabilityCategory[] Category)
		{
			// Each category goes out as a separate Category element; for example, {
			// CapabilityCategory.Device, CapabilityCategory.Media } produces two. The single
			// Capabilities element of the reply is slot 0.
			return (Capabilities)this.Invoke("GetCapabilities", new object[] { Category })[0];
		}

		[SoapDocumentMethod]
		[return: XmlElement("SystemDateAndTime")]
		public SystemDateTime GetSystemDateAndTime()
		{
			return (SystemDateTime)this.Invoke("GetSystemDateAndTime", new object[0])[0];
		}

		public void GetSystemDateAndTimeAsync(object userState)
		{
			// The lambda casts the completion object to InvokeCompletedEventArgs and copies its
			// Results, Error, Cancelled and UserState into the typed args. userState flows through
			// unchanged, so a handler can match a reply to its request.
			this.InvokeAsync("GetSystemDateAndTime", new object[0], arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetSystemDateAndTimeCompleted?.Invoke(this, new GetSystemDateAndTimeCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		public void SetSystemDateAndTime(SetDateTimeType DateTimeType, bool DaylightSavings, TimeZone TimeZone, DateTime UTCDateTime)
		{
			// UTCDateTime here is this namespace's DateTime, a Date and Time pair, not
			// System.DateTime. The four values are written in the order of this array.
			this.Invoke("SetSystemDateAndTime", new object[] { DateTimeType, DaylightSavings, TimeZone, UTCDateTime });
		}

		public void SetSystemDateAndTimeAsync(SetDateTimeType DateTimeType, bool DaylightSavings, TimeZone TimeZone, DateTime UTCDateTime, object userState)
		{
			this.InvokeAsync("SetSystemDateAndTime", new object[] { DateTimeType, DaylightSavings, TimeZone, UTCDateTime }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.SetSystemDateAndTimeCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, userState);
		}

		[SoapDocumentMethod]
		[return: XmlElement("RelayOutputs")]
		public RelayOutput[] GetRelayOutputs()
		{
			return (RelayOutput[])this.Invoke("GetRelayOutputs", new object[0])[0];
		}

		public void GetRelayOutputsAsync()
		{
			// This method takes no userState and passes null, so handlers get a null UserState and
			// cannot use it to tell overlapping calls apart; SetRelayOutputStateAsync does the
			// same.
			this.InvokeAsync("GetRelayOutputs", new object[0], arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetRelayOutputsCompleted?.Invoke(this, new GetRelayOutputsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, null);
		}

		[SoapDocumentMethod]
		public void SetRelayOutputState(string RelayOutputToken, RelayLogicalState LogicalState)
		{
			// LogicalState is written as the enum member's name, active or inactive.
			this.Invoke("SetRelayOutputState", new object[] { RelayOutputToken, LogicalState });
		}

		public void SetRelayOutputStateAsync(string RelayOutputToken, RelayLogicalState LogicalState)
		{
			this.InvokeAsync("SetRelayOutputState", new object[] { RelayOutputToken, LogicalState }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.SetRelayOutputStateCompleted?.Invoke(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState)); }, null);
		}
	}

	public delegate void GetSystemDateAndTimeCompletedEventHandler(object sender, GetSystemDateAndTimeCompletedEventArgs e);

	public class GetSystemDateAndTimeCompletedEventArgs : cCompletedEventArgs
	{
		public GetSystemDateAndTimeCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// Result casts what getresult returns for index 0, the slot the synchronous
		/// GetSystemDateAndTime returns.
		/// </summary>
		public SystemDateTime Result { get { return (SystemDateTime)this.getresult(0); } }
	}

	public delegate void GetRelayOutputsCompletedEventHandler(object sender, GetRelayOutputsCompletedEventArgs e);

	public class GetRelayOutputsCompletedEventArgs : cCompletedEventArgs
	{
		public GetRelayOutputsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		public RelayOutput[] Result { get { return (RelayOutput[])this.getresult(0); } }
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class User
	{
		public string Username;
		public string Password;
		public UserLevel UserLevel;
	}

	/// <summary>
	/// Member names are the wire strings. A reply carrying a value not listed here makes the
	/// XmlSerializer throw while reading it.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public enum UserLevel
	{
		Administrator,
		Operator,
		User,
		Anonymous,
		Extension
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public enum CapabilityCategory
	{
		All,
		Analytics,
		Device,
		Events,
		Imaging,
		Media,
		PTZ
	}

	/// <summary>
	/// A member stays null when the reply omits that element, so callers null-check before reading
	/// an XAddr.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class Capabilities
	{
		public AnalyticsCapabilities Analytics;
		public DeviceCapabilities Device;
		public EventCapabilities Events;
		public ImagingCapabilities Imaging;
		public MediaCapabilities Media;
		public PTZCapabilities PTZ;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class AnalyticsCapabilities
	{
		/// <summary>
		/// Service addresses stay as strings; the anyURI data type is not turned into a Uri object.
		/// </summary>
		[XmlElement(DataType = "anyURI")]
		public string XAddr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class EventCapabilities
	{
		[XmlElement(DataType = "anyURI")]
		public string XAddr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class ImagingCapabilities
	{
		[XmlElement(DataType = "anyURI")]
		public string XAddr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class MediaCapabilities
	{
		[XmlElement(DataType = "anyURI")]
		public string XAddr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class PTZCapabilities
	{
		[XmlElement(DataType = "anyURI")]
		public string XAddr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class DeviceCapabilities
	{
		[XmlElement(DataType = "anyURI")]
		public string XAddr;
		/// <summary>
		/// Only DeviceCapabilities has children beyond XAddr: System lists the supported versions,
		/// and IO holds two counts.
		/// </summary>
		public SystemCapabilities System;
		public IOCapabilities IO;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class SystemCapabilities
	{
		/// <summary>
		/// Each SupportedVersions element becomes one array item with no wrapping element, so a
		/// reply listing two versions yields two OnvifVersion items.
		/// </summary>
		[XmlElement("SupportedVersions")]
		public OnvifVersion[] SupportedVersions;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class OnvifVersion
	{
		public int Major;
		public int Minor;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class IOCapabilities
	{
		public int InputConnectors;
		public int RelayOutputs;
	}

	/// <summary>
	/// UTCDateTime and LocalDateTime are Date and Time pairs that callers assemble into a
	/// System.DateTime themselves.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class SystemDateTime
	{
		public SetDateTimeType DateTimeType;
		public bool DaylightSavings;
		public TimeZone TimeZone;
		public DateTime UTCDateTime;
		public DateTime LocalDateTime;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public enum SetDateTimeType
	{
		Manual,
		NTP
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class TimeZone
	{
		/// <summary>
		/// The zone is kept as the raw token text, and nothing here parses it.
		/// </summary>
		[XmlElement(DataType = "token")]
		public string TZ;
	}

	/// <summary>
	/// The schema's DateTime. Code in this namespace writes System.DateTime in full.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class DateTime
	{
		/// <summary>
		/// The fields are plain ints with no range checks, so a reply with Month 13 deserializes
		/// without error.
		/// </summary>
		public Date Date;
		public Time Time;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class Date
	{
		public int Year;
		public int Month;
		public int Day;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class Time
	{
		public int Hour;
		public int Minute;
		public int Second;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class DeviceEntity
	{
		/// <summary>
		/// Written as an XML attribute named token, not a child element. RelayOutput inherits it
		/// and adds nothing.
		/// </summary>
		[XmlAttribute]
		public string token;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class RelayOutput : DeviceEntity
	{
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public enum RelayLogicalState
	{
		/// <summary>
		/// The lowercase member names are exactly what is sent and read, so renaming them changes
		/// the wire text.
		/// </summary>
		active,
		inactive
	}
}
