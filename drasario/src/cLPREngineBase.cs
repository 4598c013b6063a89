using System.Collections.Generic;
using System.IO;
using System.Text;
using atscommon;

namespace drasario
{
	/// <summary>
	/// The program's side of the licence-plate recognition engine: the devices whose frames go to
	/// it, its run-time parameters, and its configuration and system data, kept in two files of the
	/// data folder. Recognition itself belongs to the engine, which overrides recognize and hands
	/// what it reads to report; this class recognizes nothing. The engine is installed as a class
	/// deriving from this one.
	/// </summary>
	public class cLPREngineBase
	{
		private const string CONFIGURATIONFILE = "lprconfiguration.dat";
		private const string SYSTEMFILE = "lprsystem.dat";
		private readonly object datalock = new object();
		private readonly Dictionary<short, int> devices = new Dictionary<short, int>();
		private string datafolder;
		private MetaDataCallback metadatacallback;
		protected sLPRConfig configuration;
		protected int threshold;
		protected int badchars;
		protected int grammarfilter;

		public cLPREngineBase(string datafolder)
		{
			this.datafolder = datafolder;
			this.MetaDataContext = -1;
			this.configuration = this.ReadConfigurationData();
		}

		/// <summary>
		/// The client context that receives the recognition metadata; -1 when no client does.
		/// </summary>
		public short MetaDataContext { get; set; }

		/// <summary>
		/// A repeat above 0 adds the device (or changes its repeat count); 0 removes it.
		/// </summary>
		public virtual void SetDevice(short deviceid, int repeat)
		{
			lock (this.devices)
			{
				if (repeat > 0)
				{
					this.devices[deviceid] = repeat;
				}
				else
				{
					this.devices.Remove(deviceid);
				}
			}
		}

		public virtual void SetParams(int threshold, int badchars, int grammarfilter)
		{
			this.threshold = threshold;
			this.badchars = badchars;
			this.grammarfilter = grammarfilter;
		}

		/// <summary>
		/// Where the recognition metadata goes, with MetaDataContext as its context.
		/// </summary>
		public void ProvideMetaData(MetaDataCallback callback)
		{
			this.metadatacallback = callback;
		}

		/// <summary>
		/// Frames of devices that are not added are dropped, and so are all frames while the
		/// licence field says the engine is not licensed for recognition (0).
		/// </summary>
		public void PassBitmap(short deviceid, byte[] bitmap)
		{
			int repeat;
			if (this.configuration.license == 0)
			{
				return;
			}
			lock (this.devices)
			{
				if (!this.devices.TryGetValue(deviceid, out repeat))
				{
					return;
				}
			}
			this.recognize(deviceid, bitmap, repeat);
		}

		protected virtual void recognize(short deviceid, byte[] bitmap, int repeat)
		{
		}

		/// <summary>
		/// Hands the metadata of a recognition (sentences as the service parses them) on.
		/// </summary>
		protected void report(short deviceid, string data)
		{
			MetaDataCallback callback = this.metadatacallback;
			if (callback != null)
			{
				callback(this.MetaDataContext, deviceid, data);
			}
		}

		/// <summary>
		/// The licence the engine itself holds for recognition; the base class holds none (0).
		/// </summary>
		protected virtual int license
		{
			get { return 0; }
		}

		/// <summary>
		/// Restarts with the saved configuration.
		/// </summary>
		public virtual void Reattach()
		{
			this.configuration = this.ReadConfigurationData();
		}

		/// <summary>
		/// All fields are 0 while nothing has been saved.
		/// </summary>
		public sLPRConfig ReadConfigurationData()
		{
			sLPRConfig conf = new sLPRConfig();
			conf.license = this.license;
			string[] lines;
			lock (this.datalock)
			{
				try
				{
					lines = File.ReadAllLines(Path.Combine(this.datafolder, CONFIGURATIONFILE));
				}
				catch (IOException)
				{
					return conf;
				}
			}
			foreach (string line in lines)
			{
				string[] pair = line.Split('=');
				int value;
				if (pair.Length != 2 || !int.TryParse(pair[1], out value))
				{
					continue;
				}
				switch (pair[0])
				{
					case "badchars": conf.badchars = value; break;
					case "selections": conf.selections = value; break;
					case "squareplates": conf.squareplates = value; break;
					case "blackbackground": conf.blackbackground = value; break;
				}
			}
			return conf;
		}

		/// <summary>
		/// The licence field is the engine's own: it is not stored, whatever conf holds.
		/// </summary>
		public bool SaveConfigurationData(sLPRConfig conf)
		{
			lock (this.datalock)
			{
				string text = "badchars=" + conf.badchars + "\nselections=" + conf.selections + "\nsquareplates=" + conf.squareplates + "\nblackbackground=" + conf.blackbackground + "\n";
				return this.write(CONFIGURATIONFILE, text);
			}
		}

		/// <summary>
		/// Empty while nothing has been saved.
		/// </summary>
		public string ReadSystemData()
		{
			lock (this.datalock)
			{
				try
				{
					return File.ReadAllText(Path.Combine(this.datafolder, SYSTEMFILE), Encoding.UTF8);
				}
				catch (IOException)
				{
					return "";
				}
			}
		}

		public bool SaveSystemData(string data)
		{
			lock (this.datalock)
			{
				return this.write(SYSTEMFILE, data ?? "");
			}
		}

		private bool write(string name, string text)
		{
			try
			{
				Directory.CreateDirectory(this.datafolder);
				File.WriteAllText(Path.Combine(this.datafolder, name), text, new UTF8Encoding(false));
				return true;
			}
			catch (IOException)
			{
				return false;
			}
			catch (System.UnauthorizedAccessException)
			{
				return false;
			}
		}
	}
}
