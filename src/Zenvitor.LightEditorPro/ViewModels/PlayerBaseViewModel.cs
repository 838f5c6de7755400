/*
 * Wraps a shared player server for the views. InitPlayerServer fetches the server by id and hooks
 * its property-change callback. The command and helper methods forward play, pause and seek
 * requests to it, and each does nothing while PlayerServer is null. Server notifications become
 * click reports, a Playing change notice, and a relay to whoever is assigned to
 * ServerPropertyChanged.
 */
using Zenvitor.Media.Editing;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System;
using System.ComponentModel;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class PlayerBaseViewModel : ViewModelBase
    {
        private PlayerServer playerServer;
        public PlayerServer PlayerServer {
            get { return playerServer; }
            set { Set(ref playerServer, value); }
        }

        public ICommand PlayOrPauseCommand { get; private set; }
        /// <summary>
        /// This is a public delegate field, not an event, so assigning it replaces any earlier
        /// handler. It is invoked after this view model has handled each server notification.
        /// </summary>
        public Action<string> ServerPropertyChanged;

        public PlayerBaseViewModel()
        {
            // The bool? argument only decides whether the click is reported; the toggle itself
            // always flips the current Playing state.
            PlayOrPauseCommand = new RelayCommand<bool?>((play) => PlayOrPauseCommandImpl(play));
            this.PropertyChanged += OnPropertyChanged;
        }

        public void InitPlayerServer(int id= 1)
        {
            PlayerServer = PlayerService.GetInstance(id);
            // This is plain assignment, so it replaces whatever callback the shared server
            // instance held before.
            PlayerServer.ServerPropertyChanged = serverPropertyChanged;         
        }


        public void PlayOrPauseCommandImpl(bool? play = null)
        {
            if (PlayerServer != null)
            {
                // Only a call without a value reports the button click, naming "pause" or "play"
                // from the state before the toggle.
                if (!play.HasValue)
                {
                    WpsBehaviorHelper.VideotoolsPageButton("click", "main", PlayerServer.Playing ? "pause" : "play");
                }
                PlayerServer.PlayOrPause(!PlayerServer.Playing);
            }
        }

        public void SeekTo(double value)
        {
            if (PlayerServer != null)
            {
                // The flag is true only for the duration of the SeekTo call and is cleared right
                // after it.
                PlayerServer.ChangingProgressOnRuler = true;
                PlayerServer.SeekTo(value);
                PlayerServer.ChangingProgressOnRuler = false;
            }
        }

        public void Pause()
        {
            if (PlayerServer!=null)
            {
                if (PlayerServer.Playing)
                {
                    PlayerServer.Pause();
                }
            }
        }
        /// <summary>
        /// Hook for subclasses; the base only matches "Volume" and takes no action on it.
        /// </summary>
        protected virtual void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "Volume":
                    break;
            }
        }



        private void serverPropertyChanged(string propertyName)
        {
            switch (propertyName)
            {
                case "ChangingProgressOnPlayer":
                    if (PlayerServer != null && PlayerServer.ChangingProgressOnPlayer)
                        WpsBehaviorHelper.VideotoolsPageButton("click", "main", "progress_bar");
                    break;
                case "ChangingProgress2OnRuler":
                    if (PlayerServer != null && PlayerServer.ChangingProgress2OnRuler)
                        WpsBehaviorHelper.VideotoolsPageButton("click", "main", "drag");
                    break;
                case "Playing":
                    // Re-raises Playing on this view model so bindings to this object refresh.
                    RaisePropertyChanged("Playing");
                    break;
            }
            // Runs for every property name, including names not matched above.
            ServerPropertyChanged?.Invoke(propertyName);
        }
    }
}
