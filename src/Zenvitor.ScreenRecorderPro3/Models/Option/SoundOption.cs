/*
 * Wraps an audio device entry for selection lists.
 */
using System;
using Zenvitor.ScreenRecorderPro3.Localization;
using AudioDevice = Zenvitor.Utils.Record.AudioDevice;

namespace Zenvitor.ScreenRecorderPro3.Models.Option
{
    class SoundOption : DeviceOption
    {
        public SoundOption(string name, string id, AudioDevice audioDevice)
            : base(name, id)
        {
            AudioDevice = audioDevice;
            UpdateLanguage();
        }

        public AudioDevice AudioDevice { get; }

        public bool IsDefault { get; private set; }

        public override void UpdateLanguage()
        {
            base.UpdateLanguage();
            // Only the entry whose Id is "default" has its name localized; every other device
            // keeps the raw name given to the constructor.
            if ("default".Equals(Id))
                Name = LangEx.Get(nameKey);
            else
                Name = nameKey;
        }


    }
}
