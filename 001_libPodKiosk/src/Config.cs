/*
 * Reads kiosk settings from a fixed ini file of positional lines, or writes a four-line default
 * file with a new kiosk GUID when that file is missing. The values are exposed read-only through
 * one lazily created shared instance. The first read of ConfigFile configures logging, builds the
 * instance and calls LoadConfig, and later reads return that same object. In both branches the
 * page URL is the stored URL with the kiosk GUID appended as a KioskID query value.
 */
using System;

using System.IO;

using log4net;

namespace libPodKiosk {
    /// <summary>
    /// Provides access to configurations set in the configuration file
    /// </summary>
	public class Config	{
        public ILog _log;

        // Handle to the singleton instance
        private static Config instance;
		/// <summary>
		/// Holds the third line of the file, or 3 when the default file is written.
		/// </summary>
		private int rebootTime;
		private string url;
		private bool focusOverride;
		private int focusStart;
		private int focusStep;
		private int focusMax;
		private Guid kioskGUID;

		private Config() {
            log4net.Config.XmlConfigurator.Configure();
            _log = LogManager.GetLogger(GetType());
		}

		public static Config ConfigFile {
			get
			{
				// Creation and loading happen together, so every caller sees settings already
				// loaded.
				if ( instance==null ) {
					instance = new Config();
					instance.LoadConfig();
				}
				return instance;
			}
		}

		public int RebootTime {
			get { return rebootTime; }
		}

		public string Url {
			get { return url; }
		}

		public bool FocusOverride {
			get { return focusOverride; }
		}

		public int FocusStart {
			get { return focusStart; }
		}

		public int FocusStep {
			get { return focusStep; }
		}

		public int FocusMax {
			get { return focusMax; }
		}

		public Guid KioskGUID {
			get { return kioskGUID; }
		}

		public void LoadConfig() {
			_log.Info("Load Config");
			FileInfo info = new FileInfo("c:\\install\\config.ini");
			if (info.Exists) {
				string[] lines = File.ReadAllLines("c:\\install\\config.ini");
				// Convert.ToInt32 throws on text that is not a number, and the indexing throws
				// when the file has fewer than three lines.
				rebootTime = Convert.ToInt32(lines[(int)ConfigFormat.RebootTime]);
				System.Text.StringBuilder tempurl = new System.Text.StringBuilder();
				tempurl.Append(lines[(int)ConfigFormat.Url]);
				tempurl.Append("?KioskID=");
				tempurl.Append(lines[(int)ConfigFormat.KioskGuid]);
				url = tempurl.ToString();
				// If the line does not parse, KioskGUID is left as an empty Guid while Url still
				// carries the raw text.
				Guid.TryParse(lines[(int)ConfigFormat.KioskGuid], out kioskGUID);
				
				// Focus settings are optional: each is read only when the file has its line after
				// the four base lines; otherwise it keeps its default (false or 0).
				if(lines.Length > (int)ConfigFormat.FocusOverride){			
					focusOverride = Boolean.Parse(lines[(int)ConfigFormat.FocusOverride]);
					if(lines.Length > (int)ConfigFormat.FocusStart)
						focusStart = int.Parse(lines[(int)ConfigFormat.FocusStart]);
					if(lines.Length > (int)ConfigFormat.FocusStep)
						focusStep = int.Parse(lines[(int)ConfigFormat.FocusStep]);
					if(lines.Length > (int)ConfigFormat.FocusMax)
						focusMax = int.Parse(lines[(int)ConfigFormat.FocusMax]);
				}

			} else {
				rebootTime = 3;
				int version = 1000;
				// Only the four base lines are written, so the focus settings keep their defaults
				// on the next load.
				string[] initialvalues = new string[4];
				initialvalues[(int)ConfigFormat.Url] = "http://deposits.example/webserver/lockdownkiosk.aspx";
				kioskGUID = Guid.NewGuid();
				initialvalues[(int)ConfigFormat.KioskGuid] = kioskGUID.ToString();
				initialvalues[(int)ConfigFormat.RebootTime] = rebootTime.ToString();
				initialvalues[(int)ConfigFormat.Version] = version.ToString();
				System.Text.StringBuilder tempurl = new System.Text.StringBuilder();
				tempurl.Append(initialvalues[(int)ConfigFormat.Url]);
				tempurl.Append("?KioskID=");
				tempurl.Append(initialvalues[(int)ConfigFormat.KioskGuid]);
				// Writing the file here means later loads reuse the same generated GUID rather
				// than creating a new one each time.
				File.WriteAllLines("c:\\install\\config.ini", initialvalues);
				url = tempurl.ToString();
			}
		}

		enum ConfigFormat {
			Url,
			KioskGuid,
			RebootTime,
			Version,
			FocusOverride,
			FocusStart,
			FocusMax,
			FocusStep
		};
	}
}
