using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Windows;

namespace StartPage;

public partial class App : Application
{
	protected override void OnStartup(StartupEventArgs e)
	{
		base.OnStartup(e);
		StarNewMainProcess();
	}

	public void StarNewMainProcess()
	{
		// The "runas" verb needs UseShellExecute to request elevation. The child exe is resolved
		// against the application base directory. A declined prompt ends the launcher, as nothing
		// else would close its window.
		try
		{
			Process.Start(new ProcessStartInfo
			{
				UseShellExecute = true,
				Verb = "runas",
				WorkingDirectory = System.Environment.CurrentDirectory,
				Arguments = $"StartPage,{Process.GetCurrentProcess().Id}",
				FileName = Path.Combine(System.AppContext.BaseDirectory, "Zenvitor.ScreenRecorderPro3.exe")
			});
		}
		catch (Win32Exception)
		{
			Shutdown();
		}
	}
}
