using System.ComponentModel;

namespace dalvenia
{
	/// <summary>
	/// The XML namespaces of the ONVIF services and of the standards they build on.
	/// </summary>
	internal static class cNamespaces
	{
		internal const string SCHEMA = "http://www.onvif.org/ver10/schema";
		internal const string DEVICE = "http://www.onvif.org/ver10/device/wsdl";
		internal const string MEDIA = "http://www.onvif.org/ver10/media/wsdl";
		internal const string PTZ10 = "http://www.onvif.org/ver10/ptz/wsdl";
		internal const string PTZ20 = "http://www.onvif.org/ver20/ptz/wsdl";
		internal const string EVENTS = "http://www.onvif.org/ver10/events/wsdl";
		internal const string WSNT = "http://docs.oasis-open.org/wsn/b-2";
		internal const string WSTOP = "http://docs.oasis-open.org/wsn/t-1";
		internal const string WSA = "http://www.w3.org/2005/08/addressing";
	}

	/// <summary>
	/// Base of the ...CompletedEventArgs of the proxies: the results of the call, in the order of
	/// the return value and then the out parameters. Reading one throws when the call failed or was
	/// cancelled.
	/// </summary>
	public class cCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

		public cCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState)
		{
			this.results = results;
		}

		protected object getresult(int index)
		{
			this.RaiseExceptionIfNecessary();
			return this.results[index];
		}
	}
}
