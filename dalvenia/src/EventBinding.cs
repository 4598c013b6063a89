/*
 * Three proxies share one pattern. A synchronous method passes its arguments to the inherited
 * Invoke and casts the reply slots: the return value first, then each out or ref parameter in
 * order. An Async twin sends the same array through InvokeAsync and raises a typed event from its
 * callback. EventBinding reads event properties and creates a pull-point subscription, whose reply
 * is an endpoint reference. PullPointSubscriptionBinding fetches batches of notifications, and
 * SubscriptionManagerBinding ends a subscription. Each proxy is a separate protocol object with
 * its own SOAP 1.2 setting. The serializer types below keep most WS-Addressing, notification and
 * topic content as raw XmlElement arrays.
 */
using System.ComponentModel;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;
using System.Xml.Serialization;

// Proxies of the ONVIF event service (ver10 event.wsdl, SOAP 1.2, document/literal): the service
// itself, a pull-point subscription, and WS-BaseNotification's subscription manager; with the
// operations and types that the program calls.
namespace dalvenia
{
	/// <summary>
	/// Each method here names its SOAP action and its request and response namespaces explicitly,
	/// built from cNamespaces.EVENTS plus a port type path. Changing that path changes the action
	/// sent with each request.
	/// </summary>
	[WebServiceBinding(Name = "EventBinding", Namespace = cNamespaces.EVENTS)]
	public class EventBinding : cGALVEFENWebServicesClientProtocol
	{
		/// <summary>
		/// Only these two operations have Async forms, and both pass a null userState.
		/// </summary>
		public event GetEventPropertiesCompletedEventHandler GetEventPropertiesCompleted;
		public event CreatePullPointSubscriptionCompletedEventHandler CreatePullPointSubscriptionCompleted;

		public EventBinding()
		{
			this.SoapVersion = SoapProtocolVersion.Soap12;
		}

		public new void CancelAsync(object userState)
		{
			base.CancelAsync(userState);
		}

		/// <summary>
		/// The out parameters use their own namespaces: FixedTopicSet is read in the
		/// WS-BaseNotification namespace and TopicSet in the topic namespace. The repeated
		/// TopicNamespaceLocation elements form the returned string array.
		/// </summary>
		[SoapDocumentMethod(cNamespaces.EVENTS + "/EventPortType/GetEventPropertiesRequest", RequestNamespace = cNamespaces.EVENTS, ResponseNamespace = cNamespaces.EVENTS)]
		[return: XmlElement("TopicNamespaceLocation", DataType = "anyURI")]
		public string[] GetEventProperties([XmlElement(Namespace = cNamespaces.WSNT)] out bool FixedTopicSet, [XmlElement(Namespace = cNamespaces.WSTOP)] out TopicSetType TopicSet)
		{
			// Slot 0 is the TopicNamespaceLocation array, slot 1 is FixedTopicSet and slot 2 is
			// TopicSet.
			object[] results = this.Invoke("GetEventProperties", new object[0]);
			FixedTopicSet = (bool)results[1];
			TopicSet = (TopicSetType)results[2];
			return (string[])results[0];
		}

		public void GetEventPropertiesAsync()
		{
			this.InvokeAsync("GetEventProperties", new object[0], arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.GetEventPropertiesCompleted?.Invoke(this, new GetEventPropertiesCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, null);
		}

		/// <summary>
		/// Filter, InitialTerminationTime and SubscriptionPolicy go out in that order, followed by
		/// the elements of Any as raw XML. InitialTerminationTime is a plain string, so its text is
		/// sent exactly as given.
		/// </summary>
		[SoapDocumentMethod(cNamespaces.EVENTS + "/EventPortType/CreatePullPointSubscriptionRequest", RequestNamespace = cNamespaces.EVENTS, ResponseNamespace = cNamespaces.EVENTS)]
		[return: XmlElement("SubscriptionReference")]
		public EndpointReferenceType CreatePullPointSubscription(FilterType Filter, string InitialTerminationTime, CreatePullPointSubscriptionSubscriptionPolicy SubscriptionPolicy, [XmlAnyElement] ref XmlElement[] Any, [XmlElement(Namespace = cNamespaces.WSNT)] out System.DateTime CurrentTime, [XmlElement(Namespace = cNamespaces.WSNT, IsNullable = true)] out System.DateTime? TerminationTime)
		{
			// Any is ref: its elements are sent with the request and then replaced by the extra
			// elements of the reply from slot 1. Slot 2 is CurrentTime. Slot 3, TerminationTime,
			// is nullable because its element is marked IsNullable, so a nil element yields null.
			object[] results = this.Invoke("CreatePullPointSubscription", new object[] { Filter, InitialTerminationTime, SubscriptionPolicy, Any });
			Any = (XmlElement[])results[1];
			CurrentTime = (System.DateTime)results[2];
			TerminationTime = (System.DateTime?)results[3];
			return (EndpointReferenceType)results[0];
		}

		/// <summary>
		/// The Any passed here is sent, but no ref parameter returns the reply's elements; the
		/// reply's values arrive only in the completion event's args.
		/// </summary>
		public void CreatePullPointSubscriptionAsync(FilterType Filter, string InitialTerminationTime, CreatePullPointSubscriptionSubscriptionPolicy SubscriptionPolicy, XmlElement[] Any)
		{
			this.InvokeAsync("CreatePullPointSubscription", new object[] { Filter, InitialTerminationTime, SubscriptionPolicy, Any }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.CreatePullPointSubscriptionCompleted?.Invoke(this, new CreatePullPointSubscriptionCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, null);
		}
	}

	/// <summary>
	/// A separate protocol object from EventBinding, so it keeps its own endpoint and SOAP setting.
	/// PullMessages is its only operation.
	/// </summary>
	[WebServiceBinding(Name = "PullPointSubscriptionBinding", Namespace = cNamespaces.EVENTS)]
	public class PullPointSubscriptionBinding : cGALVEFENWebServicesClientProtocol
	{
		public event PullMessagesCompletedEventHandler PullMessagesCompleted;

		public PullPointSubscriptionBinding()
		{
			this.SoapVersion = SoapProtocolVersion.Soap12;
		}

		public new void CancelAsync(object userState)
		{
			base.CancelAsync(userState);
		}

		/// <summary>
		/// Timeout is an xsd duration string, written as text such as PT5S. MessageLimit is sent as
		/// an int and Any as raw extension elements. Each NotificationMessage element of the reply
		/// becomes one NotificationMessageHolderType.
		/// </summary>
		[SoapDocumentMethod(cNamespaces.EVENTS + "/PullPointSubscription/PullMessagesRequest", RequestNamespace = cNamespaces.EVENTS, ResponseNamespace = cNamespaces.EVENTS)]
		[return: XmlElement("CurrentTime")]
		public System.DateTime PullMessages([XmlElement(DataType = "duration")] string Timeout, int MessageLimit, [XmlAnyElement] XmlElement[] Any, out System.DateTime TerminationTime, [XmlElement("NotificationMessage", Namespace = cNamespaces.WSNT)] out NotificationMessageHolderType[] NotificationMessage)
		{
			// Reply slots: 0 is CurrentTime, the return value; 1 is TerminationTime; 2 is the
			// notification array.
			object[] results = this.Invoke("PullMessages", new object[] { Timeout, MessageLimit, Any });
			TerminationTime = (System.DateTime)results[1];
			NotificationMessage = (NotificationMessageHolderType[])results[2];
			return (System.DateTime)results[0];
		}

		public void PullMessagesAsync(string Timeout, int MessageLimit, XmlElement[] Any)
		{
			// No userState is passed, so overlapping PullMessagesAsync calls cannot be told apart
			// by UserState in the handler.
			this.InvokeAsync("PullMessages", new object[] { Timeout, MessageLimit, Any }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.PullMessagesCompleted?.Invoke(this, new PullMessagesCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, null);
		}
	}

	[WebServiceBinding(Name = "SubscriptionManagerBinding", Namespace = cNamespaces.EVENTS)]
	public class SubscriptionManagerBinding : cGALVEFENWebServicesClientProtocol
	{
		public event UnsubscribeCompletedEventHandler UnsubscribeCompleted;

		public SubscriptionManagerBinding()
		{
			this.SoapVersion = SoapProtocolVersion.Soap12;
		}

		public new void CancelAsync(object userState)
		{
			base.CancelAsync(userState);
		}

		/// <summary>
		/// ParameterStyle Bare makes the Unsubscribe object itself the body element, instead of
		/// wrapping the parameters in an element named after the method. The UnsubscribeResponse
		/// element likewise becomes the whole return value. The action is a fixed
		/// WS-BaseNotification URI, not one built from cNamespaces.
		/// </summary>
		[SoapDocumentMethod("http://docs.oasis-open.org/wsn/bw-2/SubscriptionManager/UnsubscribeRequest", ParameterStyle = SoapParameterStyle.Bare)]
		[return: XmlElement("UnsubscribeResponse", Namespace = cNamespaces.WSNT)]
		public UnsubscribeResponse Unsubscribe([XmlElement("Unsubscribe", Namespace = cNamespaces.WSNT)] Unsubscribe Unsubscribe1)
		{
			// Unsubscribe1 is only the C# name. The XmlElement attribute fixes the element name,
			// so renaming the parameter leaves the wire unchanged.
			return (UnsubscribeResponse)this.Invoke("Unsubscribe", new object[] { Unsubscribe1 })[0];
		}

		public void UnsubscribeAsync(Unsubscribe Unsubscribe1)
		{
			this.InvokeAsync("Unsubscribe", new object[] { Unsubscribe1 }, arg => { InvokeCompletedEventArgs e = (InvokeCompletedEventArgs)arg; this.UnsubscribeCompleted?.Invoke(this, new UnsubscribeCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)); }, null);
		}
	}

	public delegate void GetEventPropertiesCompletedEventHandler(object sender, GetEventPropertiesCompletedEventArgs e);

	public class GetEventPropertiesCompletedEventArgs : cCompletedEventArgs
	{
		public GetEventPropertiesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// Exposes slot 0 as Result and slot 2 as TopicSet; slot 1, FixedTopicSet, has no property
		/// here.
		/// </summary>
		public string[] Result { get { return (string[])this.getresult(0); } }

		public TopicSetType TopicSet { get { return (TopicSetType)this.getresult(2); } }
	}

	public delegate void CreatePullPointSubscriptionCompletedEventHandler(object sender, CreatePullPointSubscriptionCompletedEventArgs e);

	public delegate void PullMessagesCompletedEventHandler(object sender, PullMessagesCompletedEventArgs e);

	public class PullMessagesCompletedEventArgs : cCompletedEventArgs
	{
		public PullMessagesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		/// <summary>
		/// Result is slot 0, CurrentTime, and NotificationMessage is slot 2; TerminationTime at
		/// slot 1 is not exposed.
		/// </summary>
		public System.DateTime Result { get { return (System.DateTime)this.getresult(0); } }

		public NotificationMessageHolderType[] NotificationMessage { get { return (NotificationMessageHolderType[])this.getresult(2); } }
	}

	public delegate void UnsubscribeCompletedEventHandler(object sender, UnsubscribeCompletedEventArgs e);

	public class UnsubscribeCompletedEventArgs : cCompletedEventArgs
	{
		public UnsubscribeCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }

		public UnsubscribeResponse Result { get { return (UnsubscribeResponse)this.getresult(0); } }
	}

	/// <summary>
	/// Anonymous because the schema defines the policy inline. Its content is held only as raw
	/// elements.
	/// </summary>
	[XmlType(AnonymousType = true, Namespace = cNamespaces.EVENTS)]
	public class CreatePullPointSubscriptionSubscriptionPolicy
	{
		[XmlAnyElement]
		public XmlElement[] Any;
	}

	/// <summary>
	/// WS-Addressing's endpoint reference: the address of a subscription, and the reference
	/// parameters that each message to it carries as SOAP headers.
	/// </summary>
	[XmlType(Namespace = cNamespaces.WSA)]
	public class EndpointReferenceType
	{
		/// <summary>
		/// Address holds the URI text. ReferenceParameters and any further child elements stay raw,
		/// so they can be sent back without knowing their schema.
		/// </summary>
		public AttributedURIType Address;
		public ReferenceParametersType ReferenceParameters;
		[XmlAnyElement]
		public XmlElement[] Any;
	}

	[XmlType(Namespace = cNamespaces.WSA)]
	public class AttributedURIType
	{
		/// <summary>
		/// XmlText puts the URI in the element's own text, not in a child element.
		/// </summary>
		[XmlText(DataType = "anyURI")]
		public string Value;
	}

	[XmlType(Namespace = cNamespaces.WSA)]
	public class ReferenceParametersType
	{
		[XmlAnyElement]
		public XmlElement[] Any;
	}

	[XmlType(Namespace = cNamespaces.WSTOP)]
	public class TopicSetType
	{
		/// <summary>
		/// The topic tree is kept as raw elements, and nothing here walks it.
		/// </summary>
		[XmlAnyElement]
		public XmlElement[] Any;
	}

	/// <summary>
	/// One notification. Message is the message element itself (the content of wsnt:Message),
	/// whose children are Source and Data.
	/// </summary>
	[XmlType(Namespace = cNamespaces.WSNT)]
	public class NotificationMessageHolderType
	{
		public EndpointReferenceType SubscriptionReference;
		public TopicExpressionType Topic;
		public EndpointReferenceType ProducerReference;
		/// <summary>
		/// The Message element wraps a single arbitrary element, so it maps to a small holder
		/// class.
		/// </summary>
		[XmlElement("Message")]
		public NotificationMessageHolderTypeMessage MessageHolder;

		[XmlIgnore]
		public XmlElement Message
		{
			// Returns null when the reply had no Message element; otherwise it returns the one
			// element inside it. XmlIgnore keeps the serializer from treating this read-only view
			// as another element.
			get { return this.MessageHolder == null ? null : this.MessageHolder.Any; }
		}
	}

	[XmlType(AnonymousType = true, Namespace = cNamespaces.WSNT)]
	public class NotificationMessageHolderTypeMessage
	{
		[XmlAnyElement]
		public XmlElement Any;
	}

	[XmlType(Namespace = cNamespaces.WSNT)]
	public class TopicExpressionType
	{
		/// <summary>
		/// Text and element children both go into Any in document order: a topic written as plain
		/// text arrives as an XmlText node, and nested markup arrives as XmlElement nodes.
		/// </summary>
		[XmlText]
		[XmlAnyElement]
		public XmlNode[] Any;
		[XmlAttribute(DataType = "anyURI")]
		public string Dialect;
	}

	[XmlType(AnonymousType = true, Namespace = cNamespaces.WSNT)]
	public class Unsubscribe
	{
		/// <summary>
		/// A non-null Unsubscribe whose Any is null is written as an element with no children.
		/// </summary>
		[XmlAnyElement]
		public XmlElement[] Any;
	}

	[XmlType(AnonymousType = true, Namespace = cNamespaces.WSNT)]
	public class UnsubscribeResponse
	{
		[XmlAnyElement]
		public XmlElement[] Any;
	}
}
