using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter;
using Zenvitor.Utils.VideoConverter.UserControlConvert;

namespace VideoConverterHost
{
    /// <summary>
    /// The host's part for the converter library: start it up, hand it settings and the licence
    /// state, show the trial warning, and embed the converter. Files given on the command line
    /// are added to the list.
    /// </summary>
    internal static class Program
    {
        [STAThread]
        private static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            var outputDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyVideos), "Converted");
            Directory.CreateDirectory(outputDir);
            var settings = new Dictionary<string, object>
            {
                { "ConvertOutputDir", outputDir },
                { "ConvertSnapshotsDir", Path.Combine(outputDir, "Snapshots") },
                { "ConvertConfirmOnDelete", true },
                { "ConvertConfirmOnStop", true },
                { "ConvertPromptOnComplete", true },
                { "ConvertOpenOnComplete", false }
            };

            Initialization.Initialize();
            Initialization.SetLanguage();
            // This host sells no licence: it reports the copy as unregistered, so conversions keep
            // the trial limit.
            Initialization.SetCallbacks(() => false, name => null, name => settings.TryGetValue(name, out var value) ? value : null, (name, value) => settings[name] = value);
            UserControlConvert.WarnTrialT = UserControlConvert.WarnTrialWithCommT = () =>
                MessageBox.Show("Unregistered: only 30% of each file is converted (at most one minute).", "Trial", MessageBoxButtons.OK, MessageBoxIcon.Information) == DialogResult.OK;

            using (var form = new Form { Text = "Video Converter", Width = 1280, Height = 700 })
            {
                var converter = new UserControlConvert { Dock = DockStyle.Fill };
                form.Controls.Add(converter);
                form.Shown += (sender, eventArgs) => converter.AddFiles(args);
                Application.Run(form);
            }
            Initialization.UnInitialize();
        }
    }
}
