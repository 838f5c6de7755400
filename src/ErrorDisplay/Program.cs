using System;
using System.Linq;
using System.Windows.Forms;
using System.Diagnostics;

namespace ErrorDisplay
{
    class Program
    {
        static void Main(string[] args)
        {
            // Arguments are joined with single spaces, so quoting is lost; no arguments gives an
            // empty message. The script runs only on OK.
            if(MessageBox.Show(String.Join(" ", args), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error) == DialogResult.OK)
            {
                // The relative path resolves against the working directory, not the executable's
                // folder.
                Process.Start(new ProcessStartInfo
                {
                    FileName = ".\\unstall40.bat",
                    UseShellExecute = true
                });
            }
        }
    }
}
