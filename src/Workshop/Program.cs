using System;
using System.IO;
using System.Windows.Forms;
using Steamworks;

namespace ModManager
{
	public static class Program
	{
		// The game's Steam app id is not in the first commit's files.
		const uint steamAppId = 0;

		public static bool IsSteamRunning;

		public static string myCreatedModsBaseFolder { get { return WorkshopUploader.myCreatedModsBaseFolder; } }
		public static string installedModsBaseFolder { get { return WorkshopUploader.installedModsBaseFolder; } }
		public static string packedModsBaseFolder { get { return WorkshopUploader.packedModsBaseFolder; } }

		[STAThread]
		static void Main()
		{
			Start();

			Application.EnableVisualStyles();
			Application.SetCompatibleTextRenderingDefault(false);
			Application.Run(new Form1());

			if (IsSteamRunning) SteamClient.Shutdown();
		}

		// Connects to Steam if it runs and makes the program's folders.
		internal static void Start()
		{
			try
			{
				SteamClient.Init(steamAppId);
				IsSteamRunning = true;
			}
			catch (Exception)
			{
				IsSteamRunning = false;
			}

			Directory.CreateDirectory(myCreatedModsBaseFolder);
			Directory.CreateDirectory(installedModsBaseFolder);
			Directory.CreateDirectory(packedModsBaseFolder);
		}
	}
}
