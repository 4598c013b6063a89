/*
 * Configures each outgoing WSE web service request and limits how long it may run. Every request
 * created here turns off 100-Continue and keep-alive, and it raises the host connection limit to
 * 100. The request is then stored, and a one-shot timer aborts it 60 seconds after creation. Each
 * new request replaces the stored one and restarts the timer.
 */
using System;
using System.Net;
using System.Threading;
using Microsoft.Web.Services3;
namespace dalvenia
{
	public class cGALVEFENWebServicesClientProtocol : WebServicesClientProtocol
	{
		/// <summary>
		/// Milliseconds before the stored request is aborted; it is the timer's due time, and the
		/// period of -1 makes the timer fire once.
		/// </summary>
		private const int MAXDURATIONINTERVAL = 60000;
		private HttpWebRequest corerequest;
		private Timer completetimer;

		protected override WebRequest GetWebRequest(Uri uri)
		{
			HttpWebRequest objHttpWebRequest = (HttpWebRequest)base.GetWebRequest(uri);
			// The 100-Continue and connection limit settings sit on the ServicePoint shared by all
			// requests to the same host, so they affect those requests too.
			objHttpWebRequest.ServicePoint.Expect100Continue = false;
			objHttpWebRequest.KeepAlive = false;
			if (objHttpWebRequest.ServicePoint.ConnectionLimit != 100)
			{
				objHttpWebRequest.ServicePoint.ConnectionLimit = 100;
			}
			// Only the latest request is kept, so the timer can abort only this one.
			this.corerequest = objHttpWebRequest;
			if (this.completetimer != null)
			{
				// Stops the previous timer before disposing it, so its callback cannot abort the
				// new request.
				this.completetimer.Change(-1, -1);
				(this.completetimer as IDisposable).Dispose();
			}
			this.completetimer = new System.Threading.Timer(new TimerCallback(this.completetimercallback), null, dalvenia.cGALVEFENWebServicesClientProtocol.MAXDURATIONINTERVAL, -1);
			return objHttpWebRequest;
		}

		protected override void Dispose(bool disposing)
		{
			if (this.completetimer != null)
			{
				this.completetimer.Change(-1, -1);
				(this.completetimer as IDisposable).Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Runs on a thread pool thread when the timer expires; any exception from Abort is
		/// swallowed so nothing escapes that thread.
		/// </summary>
		private void completetimercallback(object state)
		{
			if (this.corerequest != null)
			{
				try
				{
					this.corerequest.Abort();
				}
				catch
				{
				}
			}
		}
	}
}
