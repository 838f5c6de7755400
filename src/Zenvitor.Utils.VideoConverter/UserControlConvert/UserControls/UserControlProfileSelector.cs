using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.VideoConverter.Resources;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.UserControls
{
    /// <summary>
    /// The output-format picker of the profile drop-down: formats on the left, their presets on
    /// the right. Choosing a preset makes it the current profile and closes the drop-down.
    /// </summary>
    public class UserControlProfileSelector : UserControl
    {
        private readonly ListBox _listProfiles;
        private readonly ListBox _listPresets;

        public UserControlProfileSelector()
        {
            BackColor = Color.FromArgb(246, 247, 247);
            Size = new Size(420, 525);
            _listProfiles = new ListBox { Dock = DockStyle.Left, Width = 140, BorderStyle = BorderStyle.None, IntegralHeight = false, Font = Fonts.Font12 };
            _listPresets = new ListBox { Dock = DockStyle.Fill, BorderStyle = BorderStyle.None, IntegralHeight = false, Font = Fonts.Font12 };
            Controls.Add(_listPresets);
            Controls.Add(_listProfiles);
            _listProfiles.SelectedIndexChanged += (sender, args) =>
            {
                _listPresets.Items.Clear();
                if (_listProfiles.SelectedItem is Profile profile && profile.Presets != null)
                    _listPresets.Items.AddRange(profile.Presets.OfType<object>().ToArray());
            };
            _listPresets.Click += (sender, args) => SelectProfile();
            _listPresets.KeyDown += (sender, args) =>
            {
                if (args.KeyCode == Keys.Enter) SelectProfile();
            };
        }

        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            if (!Visible || DesignMode) return;
            var parameters = Singleton<ConversionParameters>.Instance;
            _listProfiles.Items.Clear();
            _listProfiles.Items.AddRange(parameters.Profiles.OfType<object>().ToArray());
            _listProfiles.SelectedItem = parameters.Profiles.FirstOrDefault(profile => profile.Equals(parameters.CurrentProfile));
        }

        private void SelectProfile()
        {
            if (!(_listProfiles.SelectedItem is Profile profile) || !(_listPresets.SelectedItem is ProfilePreset preset)) return;
            Singleton<ConversionParameters>.Instance.CurrentProfile = new Profile(profile) { Presets = new[] { new ProfilePreset(preset) } };
            (Parent as ToolStripDropDown)?.Close();
        }
    }
}
