/*
 * Mirrors the shared UIRecOptions zoom state into bindable IsZoomState and IsZoomFrozen properties
 * for the recording background view. The constructor subscribes to the singleton's ZoomRegion
 * event and PropertyChanged. DisposeDelegate removes both handlers, and until it is called the
 * singleton's events keep this instance reachable.
 */
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal class RecBackgroundViewModel : ViewModelBase
    {
        private bool isZoomFrozen;
        private bool isZoomState;

        public RecBackgroundViewModel()
        {
            UIRecOptions.ZoomRegion += ZoomRecordRegion;
            UIRecOptions.PropertyChanged += OnUIRecOptionsPropertyChanged;
        }

        public UIRecOptions UIRecOptions => UIRecOptions.Instance;

        public void DisposeDelegate()
        {
            UIRecOptions.ZoomRegion -= ZoomRecordRegion;
            UIRecOptions.PropertyChanged -= OnUIRecOptionsPropertyChanged;
        }

        public bool IsZoomFrozen
        {
            get
            {
                return isZoomFrozen;
            }

            set
            {
                Set(ref isZoomFrozen, value, false, nameof(IsZoomFrozen));
            }
        }

        public bool IsZoomState
        {
            get
            {
                return isZoomState;
            }

            set
            {
                Set(ref isZoomState, value, false, nameof(IsZoomState));
            }
        }

        public void ZoomRecordRegion(bool turnNarrow)
        {
            // One assignment writes the same flag to the shared RegionZoomOpen option and to the
            // local IsZoomState, so the two stay in step.
            IsZoomState = UIRecOptions.RegionZoomOpen = turnNarrow;
        }

        private void FrozenZoomRegion(bool turnFrozen)
        {
            IsZoomFrozen = turnFrozen;
        }

        private void OnUIRecOptionsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only IsZoomFrozen is copied back from the singleton; all other option changes are
            // ignored here.
            if (e.PropertyName == nameof(Models.UIRecOptions.IsZoomFrozen))
            {
                IsZoomFrozen = Models.UIRecOptions.Instance.IsZoomFrozen;
            }
        }
    }
}
