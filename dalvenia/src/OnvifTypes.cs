/*
 * Maps the ONVIF shared schema types onto classes that XmlSerializer reads and writes: public
 * fields become child elements in declaration order, [XmlAttribute] fields become attributes, and
 * each type's XmlType attribute ties it to cNamespaces.SCHEMA, or to WSNT for FilterType. Profile
 * nests one of each configuration, every one of which derives from ConfigurationEntity. Those
 * configurations in turn nest the smaller value types such as VideoResolution,
 * MulticastConfiguration and the PTZ vectors and ranges. No type holds logic, so changing a
 * field's name, type, attribute or order changes the XML that is written and accepted.
 */
using System.Xml;
using System.Xml.Serialization;

// Types of the ONVIF schema (ver10, onvif.xsd) that more than one service uses. Profile and the
// configurations are sent to clients as XML, and VideoEncoderConfiguration comes back from them,
// so these keep the schema's whole shape; anything the schema adds later lands in Any and AnyAttr.
namespace dalvenia
{
	/// <summary>
	/// Root of a media profile: each configuration field is left null when absent, because
	/// XmlSerializer omits a null reference field on write and leaves the field null when its
	/// element is missing on read.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class Profile
	{
		public string Name;
		public VideoSourceConfiguration VideoSourceConfiguration;
		public AudioSourceConfiguration AudioSourceConfiguration;
		public VideoEncoderConfiguration VideoEncoderConfiguration;
		public AudioEncoderConfiguration AudioEncoderConfiguration;
		public VideoAnalyticsConfiguration VideoAnalyticsConfiguration;
		public PTZConfiguration PTZConfiguration;
		public MetadataConfiguration MetadataConfiguration;
		public ExtensionType Extension;
		[XmlAttribute]
		public string token;
		/// <summary>
		/// The @ prefix lets the C# keyword fixed serve as the field name, while the attribute is
		/// still written as fixed.
		/// </summary>
		[XmlAttribute]
		public bool @fixed;
		[XmlIgnore]
		public bool fixedSpecified;
		/// <summary>
		/// Collects attributes of the profile element that no field above matches and writes them
		/// back out, so unknown attributes survive a read followed by a write.
		/// </summary>
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	/// <summary>
	/// The content of the schema's Extension elements, which this program does not read.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class ExtensionType
	{
		[XmlAnyElement]
		public XmlElement[] Any;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	/// <summary>
	/// Base of the configuration types; XmlSerializer writes these members before a derived type's
	/// own fields, so Name and UseCount always precede the subclass's elements.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class ConfigurationEntity
	{
		public string Name;
		/// <summary>
		/// A value type with no Specified companion, so UseCount is always written, as 0 when never
		/// set.
		/// </summary>
		public int UseCount;
		[XmlAttribute]
		public string token;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class VideoSourceConfiguration : ConfigurationEntity
	{
		public string SourceToken;
		public IntRectangle Bounds;
		/// <summary>
		/// Elements that match no named field are gathered here on read, and on write they are
		/// emitted at this position, between Bounds and Extension.
		/// </summary>
		[XmlAnyElement]
		public XmlElement[] Any;
		public ExtensionType Extension;
		[XmlAttribute]
		public string ViewMode;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	/// <summary>
	/// Corner and size as four integer attributes on one element, for example x="0" y="0"
	/// width="1920" height="1080".
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class IntRectangle
	{
		[XmlAttribute]
		public int x;
		[XmlAttribute]
		public int y;
		[XmlAttribute]
		public int width;
		[XmlAttribute]
		public int height;
	}

	/// <summary>
	/// MPEG4 and H264 are separate reference fields, and whichever one is left null is omitted;
	/// Quality, being a float, is always written.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class VideoEncoderConfiguration : ConfigurationEntity
	{
		public VideoEncoding Encoding;
		public VideoResolution Resolution;
		public float Quality;
		public VideoRateControl RateControl;
		public Mpeg4Configuration MPEG4;
		public H264Configuration H264;
		public MulticastConfiguration Multicast;
		/// <summary>
		/// DataType duration keeps the value as xsd:duration text such as PT60S, stored as a plain
		/// string with no conversion to TimeSpan.
		/// </summary>
		[XmlElement(DataType = "duration")]
		public string SessionTimeout;
		[XmlAnyElement]
		public XmlElement[] Any;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	/// <summary>
	/// XmlSerializer writes enum members by name, so these identifiers are the exact wire text, and
	/// renaming one changes both what is sent and what is accepted.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public enum VideoEncoding
	{
		JPEG,
		MPEG4,
		H264
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class VideoResolution
	{
		public int Width;
		public int Height;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class VideoRateControl
	{
		public int FrameRateLimit;
		public int EncodingInterval;
		public int BitrateLimit;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class Mpeg4Configuration
	{
		public int GovLength;
		public Mpeg4Profile Mpeg4Profile;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public enum Mpeg4Profile
	{
		SP,
		ASP
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class H264Configuration
	{
		public int GovLength;
		public H264Profile H264Profile;
	}

	/// <summary>
	/// Same rule as VideoEncoding: the member names are the literal values, and an incoming value
	/// not listed here makes deserialization throw.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public enum H264Profile
	{
		Baseline,
		Main,
		Extended,
		High
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class MulticastConfiguration
	{
		public OnvifIPAddress Address;
		public int Port;
		public int TTL;
		public bool AutoStart;
		[XmlAnyElement]
		public XmlElement[] Any;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	/// <summary>
	/// The schema's IPAddress, named apart from System.Net.IPAddress for the files that import
	/// both namespaces.
	/// </summary>
	[XmlType("IPAddress", Namespace = cNamespaces.SCHEMA)]
	public class OnvifIPAddress
	{
		public IPType Type;
		/// <summary>
		/// DataType token makes the address whitespace-normalized token text; it is kept as a
		/// string and never parsed into an address object.
		/// </summary>
		[XmlElement(DataType = "token")]
		public string IPv4Address;
		[XmlElement(DataType = "token")]
		public string IPv6Address;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public enum IPType
	{
		IPv4,
		IPv6
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class AudioSourceConfiguration : ConfigurationEntity
	{
		public string SourceToken;
		[XmlAnyElement]
		public XmlElement[] Any;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class AudioEncoderConfiguration : ConfigurationEntity
	{
		public AudioEncoding Encoding;
		public int Bitrate;
		public int SampleRate;
		public MulticastConfiguration Multicast;
		[XmlElement(DataType = "duration")]
		public string SessionTimeout;
		[XmlAnyElement]
		public XmlElement[] Any;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public enum AudioEncoding
	{
		G711,
		G726,
		AAC
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class VideoAnalyticsConfiguration : ConfigurationEntity
	{
		public AnalyticsEngineConfiguration AnalyticsEngineConfiguration;
		public RuleEngineConfiguration RuleEngineConfiguration;
		[XmlAnyElement]
		public XmlElement[] Any;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class AnalyticsEngineConfiguration
	{
		/// <summary>
		/// XmlElement on an array writes one AnalyticsModule element per entry directly inside this
		/// element, with no wrapping element; a null array writes none.
		/// </summary>
		[XmlElement("AnalyticsModule")]
		public Config[] AnalyticsModule;
		public ExtensionType Extension;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class RuleEngineConfiguration
	{
		[XmlElement("Rule")]
		public Config[] Rule;
		public ExtensionType Extension;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class Config
	{
		public ItemList Parameters;
		[XmlAttribute]
		public string Name;
		/// <summary>
		/// An XmlQualifiedName attribute is written and read as prefix:name text, resolved against
		/// the namespace declarations in scope.
		/// </summary>
		[XmlAttribute]
		public XmlQualifiedName Type;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class ItemList
	{
		[XmlElement("SimpleItem")]
		public ItemListSimpleItem[] SimpleItem;
		[XmlElement("ElementItem")]
		public ItemListElementItem[] ElementItem;
		public ExtensionType Extension;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	/// <summary>
	/// AnonymousType marks this as the inline type of the SimpleItem element rather than a named
	/// schema type; Name and Value are both plain string attributes.
	/// </summary>
	[XmlType(AnonymousType = true, Namespace = cNamespaces.SCHEMA)]
	public class ItemListSimpleItem
	{
		[XmlAttribute]
		public string Name;
		[XmlAttribute]
		public string Value;
	}

	[XmlType(AnonymousType = true, Namespace = cNamespaces.SCHEMA)]
	public class ItemListElementItem
	{
		/// <summary>
		/// A single XmlElement, not an array, so it holds one child element of the ElementItem.
		/// </summary>
		[XmlAnyElement]
		public XmlElement Any;
		[XmlAttribute]
		public string Name;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class PTZConfiguration : ConfigurationEntity
	{
		public string NodeToken;
		/// <summary>
		/// These six default-space fields hold URIs as strings; DataType anyURI only names the
		/// schema type, and no Uri object is built.
		/// </summary>
		[XmlElement(DataType = "anyURI")]
		public string DefaultAbsolutePantTiltPositionSpace;
		[XmlElement(DataType = "anyURI")]
		public string DefaultAbsoluteZoomPositionSpace;
		[XmlElement(DataType = "anyURI")]
		public string DefaultRelativePanTiltTranslationSpace;
		[XmlElement(DataType = "anyURI")]
		public string DefaultRelativeZoomTranslationSpace;
		[XmlElement(DataType = "anyURI")]
		public string DefaultContinuousPanTiltVelocitySpace;
		[XmlElement(DataType = "anyURI")]
		public string DefaultContinuousZoomVelocitySpace;
		public PTZSpeed DefaultPTZSpeed;
		[XmlElement(DataType = "duration")]
		public string DefaultPTZTimeout;
		public PanTiltLimits PanTiltLimits;
		public ZoomLimits ZoomLimits;
		public ExtensionType Extension;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class PTZSpeed
	{
		public Vector2D PanTilt;
		public Vector1D Zoom;
	}

	/// <summary>
	/// A point with float x and y attributes plus the URI of its coordinate space, for example
	/// x="0.5" y="-0.5"; this class imposes no range on the values.
	/// </summary>
	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class Vector2D
	{
		[XmlAttribute]
		public float x;
		[XmlAttribute]
		public float y;
		[XmlAttribute(DataType = "anyURI")]
		public string space;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class Vector1D
	{
		[XmlAttribute]
		public float x;
		[XmlAttribute(DataType = "anyURI")]
		public string space;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class PanTiltLimits
	{
		public Space2DDescription Range;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class ZoomLimits
	{
		public Space1DDescription Range;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class Space2DDescription
	{
		[XmlElement(DataType = "anyURI")]
		public string URI;
		public FloatRange XRange;
		public FloatRange YRange;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class Space1DDescription
	{
		[XmlElement(DataType = "anyURI")]
		public string URI;
		public FloatRange XRange;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class FloatRange
	{
		public float Min;
		public float Max;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class MetadataConfiguration : ConfigurationEntity
	{
		public PTZFilter PTZStatus;
		public EventSubscription Events;
		/// <summary>
		/// Analytics is written only while AnalyticsSpecified is true, and on read
		/// AnalyticsSpecified reports whether the element was present, which tells a false value
		/// apart from a missing one.
		/// </summary>
		public bool Analytics;
		[XmlIgnore]
		public bool AnalyticsSpecified;
		public MulticastConfiguration Multicast;
		[XmlElement(DataType = "duration")]
		public string SessionTimeout;
		/// <summary>
		/// Because this field is declared between SessionTimeout and AnalyticsEngineConfiguration,
		/// captured extra elements are written at that point in the sequence, and moving the field
		/// moves them in the output.
		/// </summary>
		[XmlAnyElement]
		public XmlElement[] Any;
		public AnalyticsEngineConfiguration AnalyticsEngineConfiguration;
		public ExtensionType Extension;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class PTZFilter
	{
		public bool Status;
		public bool Position;
	}

	[XmlType(Namespace = cNamespaces.SCHEMA)]
	public class EventSubscription
	{
		public FilterType Filter;
		public EventSubscriptionSubscriptionPolicy SubscriptionPolicy;
		[XmlAnyElement]
		public XmlElement[] Any;
		[XmlAnyAttribute]
		public XmlAttribute[] AnyAttr;
	}

	/// <summary>
	/// AnonymousType for the inline SubscriptionPolicy element; all of its content is kept as raw
	/// elements.
	/// </summary>
	[XmlType(AnonymousType = true, Namespace = cNamespaces.SCHEMA)]
	public class EventSubscriptionSubscriptionPolicy
	{
		[XmlAnyElement]
		public XmlElement[] Any;
	}

	/// <summary>
	/// WS-BaseNotification's filter: its content (topic and message expressions) is kept as XML.
	/// </summary>
	[XmlType(Namespace = cNamespaces.WSNT)]
	public class FilterType
	{
		[XmlAnyElement]
		public XmlElement[] Any;
	}
}
