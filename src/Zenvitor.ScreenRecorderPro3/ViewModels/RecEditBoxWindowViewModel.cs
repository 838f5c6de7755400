/*
 * Drives the annotation toolbar that controls a RecEditWindow drawing overlay during screen
 * recording. Turning UIRecOptions.Editing on shows the overlay, restores the last tool settings
 * and places the toolbar over the edit region. Turning it off saves those settings to
 * RecordImp.LastEditInfo, clears the canvas and hides both windows after a short delay. The view
 * model's own PropertyChanged handler pushes toolbar state (mode, colour, thickness, font size,
 * window rectangle) into EditConfig and the overlay. RecordManager and UIRecOptions events keep
 * the overlay's region, converted to device-independent units, in step with the recording.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Recording.Edit;
using Zenvitor.ScreenRecorderPro3.Views;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Threading;
using System.Threading.Tasks;
using RecordImp = Zenvitor.ScreenRecorderPro3.Models.RecordImp;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class RecEditBoxWindowViewModel : ViewModelBase
    {
        /// <summary>
        /// Starts as an empty delegate, so it can be invoked before a view assigns it; it is called
        /// when editing closes while recording.
        /// </summary>
        public Action UpdateWindowRect = () => { };
        
        /// <summary>
        /// Reset to an empty rectangle when editing closes while not recording.
        /// </summary>
        public Rect RectangleEdit = new Rect(0, 0, 0, 0);

        /// <summary>
        /// Records whether editing was on when a region move began, so MovingRegionEnd reshows the
        /// toolbar only in that case.
        /// </summary>
        private bool editingBeforeMoving;
       
        /// <summary>
        /// Receives the edit region in device-independent units so the view can place the toolbar
        /// near it.
        /// </summary>
        public System.Action<Rect> UpdatePlacementHander;
        public System.Action<bool> SetDisplay;

        private Visibility visibility;
        public Window Opener { get; set; }
        UIRecOptions UIRecOptions { get { return UIRecOptions.Instance; } }
        public RecEditWindow EditWindow { get { return editWindow; } }
        /// <summary>
        /// Uses RecordManager's region while recording and the user's selected region otherwise;
        /// callers pass it through ToDeviceIndependentRect before handing it to WPF.
        /// </summary>
        public System.Drawing.Rectangle MainEditRegion
        {
            get
            {
                return UIRecOptions.Instance.IsRecording ? RecordManager.EditRegion : UIRecOptions.Instance.SelectedRegion;
            }
        }

        private double windowLeft;
        private double windowTop;
        private double windowWidth;
        private double windowHeight;
        private EditMode recEditMode;
        private System.Windows.Media.Color selectedColor;
        private bool isChoosingFontSize;
        private bool isChoosingColor;
        private bool whiteBoardMode;
        /// <summary>
        /// Mode to restore on the next open; None makes the next open start with Brush.
        /// </summary>
        public EditMode lastEditMode;
        /// <summary>
        /// Created with this view model; InitEdit hides it and wires its keyboard events.
        /// </summary>
        private RecEditWindow editWindow = new RecEditWindow();
        /// <summary>
        /// Replaced in InitEdit by a value derived from EditConfig.LineWidth.
        /// </summary>
        private string lineThickness = "Middle";
        private CornerRadius winChromeRadius = new CornerRadius(0);
        private Thickness winChromePadding = new Thickness(0);
        private int selectedFontSize = EditConfig.FontSize;

        public Visibility Visibility
        {
            get
            {
                return visibility;
            }

            set
            {
                // When hiding, SetDisplay(false) runs before the change notification; when
                // showing, SetDisplay(true) runs after it. The overlay's control region is
                // therefore updated between the two.
                if (value != Visibility.Visible && SetDisplay != null)
                {
                    SetDisplay(false);
                }
                Set(ref visibility, value, false, nameof(Visibility));
                if (value == Visibility.Visible && SetDisplay != null)
                {
                    SetDisplay(true);
                }
            }
        }

        public double WindowLeft
        {
            get
            {
                return windowLeft;
            }

            set
            {
                Set(ref windowLeft, value, false, nameof(WindowLeft));
            }
        }

        public double WindowTop
        {
            get
            {
                return windowTop;
            }

            set
            {
                Set(ref windowTop, value, false, nameof(WindowTop));
            }
        }

        public double WindowWidth
        {
            get
            {
                return windowWidth;
            }

            set
            {
                Set(ref windowWidth, value, false, nameof(WindowWidth));
            }
        }

        public double WindowHeight
        {
            get
            {
                return windowHeight;
            }

            set
            {
                Set(ref windowHeight, value, false, nameof(WindowHeight));
            }
        }

        public EditMode RecEditMode
        {
            get
            {
                return recEditMode;
            }

            set
            {
                Set(ref recEditMode, value, false, nameof(RecEditMode));
            }
        }

        public string LineThickness
        {
            get
            {
                return lineThickness;
            }

            set
            {
                Set(ref lineThickness, value, false, nameof(LineThickness));
            }
        }

        public System.Windows.Media.Color SelectedColor
        {
            get
            {
                return selectedColor;
            }

            set
            {
                Set(ref selectedColor, value, false, nameof(SelectedColor));
            }
        }

        public CornerRadius WinChromeRadius
        {
            get
            {
                return winChromeRadius;
            }
            set
            {
                Set(ref winChromeRadius, value, false, nameof(WinChromeRadius));
            }
        }

        public Thickness WinChromePadding
        {
            get
            {
                return winChromePadding;
            }
            set
            {
                Set(ref winChromePadding, value, false, nameof(WinChromePadding));
            }
        }

        /// <summary>
        /// Kept in ascending order because OnEditWindowAltIncrease steps to the neighbouring entry
        /// for larger or smaller text.
        /// </summary>
        public int[] SupportedFontSizes { get; } = new int[] { 16, 18, 20, 28, 36, 48, 72 };

        public int SelectedFontSize
        {
            get
            {
                return selectedFontSize;
            }

            set
            {
                Set(ref selectedFontSize, value, false, nameof(SelectedFontSize));
            }
        }

        public bool IsChoosingFontSize
        {
            get
            {
                return isChoosingFontSize;
            }

            set
            {
                Set(ref isChoosingFontSize, value, false, nameof(IsChoosingFontSize));
            }
        }

        public bool IsChoosingColor
        {
            get
            {
                return isChoosingColor;
            }

            set
            {
                Set(ref isChoosingColor, value, false, nameof(IsChoosingColor));
            }
        }

        public bool WhiteBoardMode
        {
            get
            {
                return whiteBoardMode;
            }

            private set
            {
                Set(ref whiteBoardMode, value, false, nameof(WhiteBoardMode));
            }
        }

        public bool IsRecording
        {
            get
            {
                return RecordManager.IsRecording;
            }
        }

        public ICommand SetEditModeCommand { get; private set; }

        public ICommand SetLineThicknessCommand { get; private set; }

        public ICommand SetFontSizeCommand { get; private set; }

        public ICommand UndoEditCommand { get; private set; }

        public ICommand ClearEditCommand { get; private set; }

        public ICommand CloseEditCommand { get; private set; }

        public ICommand WhiteBoardCommand { get; private set; }

        public ICommand CloseCommand { get; private set; }

        /// <summary>
        /// Maps the string parameter of SetEditModeCommand to an EditMode; filled once in InitEdit.
        /// </summary>
        Dictionary<string, EditMode> modesParams = new Dictionary<string, EditMode>();
        /// <summary>
        /// Set by keyboard-driven mode changes; while true, toolbar mode commands are ignored for
        /// as long as the overlay says the key suspension holds.
        /// </summary>
        bool suspendSetEditMode = false;

        public RecEditBoxWindowViewModel()
        {
            SetEditModeCommand = new RelayCommand<string>(param => SetEditModeCommandImp(param));
            SetLineThicknessCommand = new RelayCommand<string>(param => { LineThickness = param; });
            SetFontSizeCommand = new RelayCommand<string>(param => SetFontSizeCommandImp(param));
            UndoEditCommand = new RelayCommand(() => EditWindow?.Undo());
            ClearEditCommand = new RelayCommand(() => ClearEditCommandImp());
            CloseEditCommand = new RelayCommand(() => CloseEditCommandImp());
            WhiteBoardCommand = new RelayCommand(() => WhiteBoardCommandImp());
            CloseCommand = new RelayCommand(() => CloseCommandImp());

            // Both sources of edit-region changes share one handler, which recomputes the overlay
            // region from MainEditRegion.
            UIRecOptions.EditRegionChanged += OnRecordManagerEditRegionChanged;
            RecordManager.EditRegionChanged += OnRecordManagerEditRegionChanged;
            RecordManager.MovingRegionBegin += OnRecordManagerMovingRegionBegin;
            RecordManager.MovingRegionEnd += OnRecordManagerMovingRegionEnd;
            RecordManager.IsRecordingChanged += OnRecordManagerIsRecordingChanged;
            Models.UIRecOptions.Instance.PropertyChanged += OnUIRecOptionsPropertyChanged;
            // Subscribed before InitEdit, so InitEdit's LineThickness and SelectedColor
            // assignments already flow into EditConfig through OnPropertyChanged.
            PropertyChanged += OnPropertyChanged;
            InitEdit();

            if (!AppSettings.IsWin10)
            {
                // Outside Windows 10 the toolbar chrome gets 8-unit rounded corners.
                WinChromeRadius = new CornerRadius(8);
                WinChromePadding = new Thickness(0,0,0,0);
            }

        }

        private void OnRecordManagerIsRecordingChanged()
        {
            //if change edit size after start recording, then change editing window size
            //edit region size only changed during capturing large screen size
            if (RecordManager.IsRecording)
            {
                // Recording start can change the edit region, so the toolbar is re-placed from the
                // current region.
                UpdatePlacementHander?.Invoke(CoordinateHelper.ToDeviceIndependentRect(MainEditRegion));
            }
            //if turn off autocut button, then Editing will be closed automatically
            //when the button is turned off again, Editing should not be triggered again
            else if (!RecordManager.IsStoppedAutoCut)
            {
                // Marshals onto the UI thread because Editing change handlers show and hide
                // windows.
                Application.Current.Dispatcher.Invoke(() => UIRecOptions.Editing = false);
            }
            else
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    if (EditWindow != null)
                    {
                        //update Z index to their original order
                        EditWindow.Topmost = false;
                        // Switching Topmost off then on pushes the overlay back to the top of the
                        // z-order; in debug mode it stays non-topmost.
                        EditWindow.Topmost = !App.IsDebugMode;
                    }
                });
            }
        }

        private void OnRecordManagerEditRegionChanged()
        {
            EditWindow.EditRegion = CoordinateHelper.ToDeviceIndependentRect(MainEditRegion);
        }

        private void OnRecordManagerMovingRegionBegin()
        {
            // Captured before hiding so OnRecordManagerMovingRegionEnd knows whether to show the
            // toolbar again.
            editingBeforeMoving = UIRecOptions.Instance.Editing;
            if (editingBeforeMoving)
            {
                RecEditBoxWindowViewModelHelper.Hide();
            }
        }

        private void OnRecordManagerMovingRegionEnd()
        {
            // Re-placement runs even if editing was off, so the next open starts at the moved
            // region.
            UpdatePlacement();
            if (editingBeforeMoving)
            {
                RecEditBoxWindowViewModelHelper.Show();
            }
        }

        void EditClearup()
        {
            // The current tools are stored before RecEditMode is reset to None by the caller;
            // GetLastEdit reads them back on the next open.
            RecordImp.LastEditInfo.RecEditMode = RecEditMode;
            RecordImp.LastEditInfo.LineThickness = LineThickness;
            RecordImp.LastEditInfo.SelectedColor = SelectedColor;
            // Removes all drawn elements; the false argument is passed through to the canvas
            // unchanged.
            EditWindow?.DrawingCanvas?.RemoveAllElements(false);
            WhiteBoardMode = false;
            EditWindow?.OpenCloseWhiteBoard(false);
            EditWindow.InvalidateVisual();
            editingBeforeMoving = false;
        }

        void OnUIRecOptionsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(UIRecOptions.Editing))
            {
                if (Models.UIRecOptions.Instance.Editing)
                {
                    if (EditWindow != null)
                    {
                        EditWindow.Show();
                        //make sure edit window is in top
                        EditWindow.Topmost = false;
                        EditWindow.Topmost = !App.IsDebugMode;
                        // GetLastEdit runs before the region is set and before the mode is
                        // replaced below, so colour and thickness come from the last session.
                        GetLastEdit();
                        EditWindow.EditRegion = CoordinateHelper.ToDeviceIndependentRect(MainEditRegion);
                    }
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_floatmenu, WpsSendKey.click, "mark");
                    RecEditBoxWindowViewModelHelper.Show();
                    UpdatePlacement();
                    BehaviorStatistics.InRecording.RecEditUsed = true;
                    // Overrides the restored mode: the mode kept from a closed session during
                    // recording, otherwise Brush. For example, closing while recording in Arrow
                    // mode makes the next open start in Arrow.
                    RecEditMode = lastEditMode == EditMode.None ? EditMode.Brush : lastEditMode;
                }
                else
                {
                    EditClearup();
                    // lastEditMode is kept only while recording; closing outside a recording
                    // forgets it, so the next open starts in Brush.
                    this.lastEditMode = IsRecording ? RecEditMode : EditMode.None;
                    RecEditMode = EditMode.None;
                    if (Models.UIRecOptions.Instance.IsRecording)
                    {
                        UpdateWindowRect?.Invoke();
                    }
                    else
                    {
                        RectangleEdit = new Rect(0, 0, 0, 0);
                    }
                    // The hide is delayed 150 ms on a worker thread, then marshalled back to the
                    // UI thread, so a quick close and reopen do not collide.
                    Task.Factory.StartNew(() =>
                    {
                        //Added delay to avoid closing now and next second to open could interfere with each other.
                        Thread.Sleep(150);
                        Application.Current.Dispatcher.Invoke(() =>
                        {
                            EditWindow?.Hide();
                            RecEditBoxWindowViewModelHelper.Hide();
                        });
                    });
                }
            }
            else if (e.PropertyName == nameof(UIRecOptions.SelectedRegion))
            {
                UpdatePlacement();
            }
        }

        void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Central dispatcher for this view model's own changes; MvvmLight's Set raises a
            // change only when the value actually differs.
            switch (e.PropertyName)
            {
                case nameof(RecEditMode):
                    OnRecEditModeChanged();
                    break;
                case nameof(WindowWidth):
                case nameof(WindowLeft):
                case nameof(this.Visibility):
                case nameof(WindowTop):
                case nameof(WindowHeight):
                    UpdateEditControlRegion();
                    break;
                case nameof(SelectedFontSize):
                    OnSelectedFontSizeChanged();
                    break;
                case nameof(IsChoosingFontSize):
                case nameof(IsChoosingColor):
                    {
                        // Drawing on the overlay is disabled while either the font size picker or
                        // the colour picker is open.
                        EditWindow.EnableEditOperation = !IsChoosingFontSize && !IsChoosingColor;
                        break;
                    }
                case nameof(LineThickness):
                    OnLineThicknessChanged();
                    break;
                case nameof(SelectedColor):
                    OnSelectedColorChanged();
                    break;
                case nameof(WhiteBoardMode):
                    {
                        // Publishes whiteboard state to the shared options so other views can
                        // react.
                        UIRecOptions.IsInWhiteBoard = WhiteBoardMode;
                    }
                    break;
            }
        }

        void UpdatePlacement()
        {
            // Uses the overlay's stored region, which is already in device-independent units, so
            // no conversion is needed here.
            UpdatePlacementHander?.Invoke(EditWindow.EditRegion);
            EditWindow?.UpdateEditBoard();
        }

        void UpdateEditControlRegion()
        {
            // Coordinates are truncated to whole units, so a left of 100.7 becomes 100. A hidden
            // toolbar gives an empty rectangle, so it no longer reserves space on the overlay.
            EditWindow.ControlRegion = Visibility == Visibility.Visible ?
            new Rect((int)WindowLeft, (int)WindowTop, (int)WindowWidth, (int)WindowHeight) :
            new Rect(0, 0, 0, 0);
        }

        private void OnRecEditModeChanged()
        {
            //set accurate default color
            SelectedColor = RecEditMode == EditMode.Highlighter ? EditConfig.HighlightColor : EditConfig.LineColor;
            SelectedFontSize = RecEditMode == EditMode.Index ? EditConfig.IndexTextSize : EditConfig.FontSize;
            // Setting SelectedColor and SelectedFontSize here re-enters OnPropertyChanged and
            // writes them back to EditConfig under the new mode.
            EditWindow.EditMode = RecEditMode;
            EditWindow.EditRegion = CoordinateHelper.ToDeviceIndependentRect(MainEditRegion);
            UpdateEditControlRegion();
        }

        private void OnLineThicknessChanged()
        {
            // "Fill" leaves LineWidth as it was; any other string changes nothing.
            switch (LineThickness)
            {
                case "Fill":
                    EditConfig.Fill = true;
                    break;
                case "Thick":
                    EditConfig.Fill = false;
                    EditConfig.LineWidth = AppSettings.EditThickLineWidth;
                    break;
                case "Middle":
                    EditConfig.Fill = false;
                    EditConfig.LineWidth = AppSettings.EditMiddleLineWidth;
                    break;
                case "Thin":
                    EditConfig.Fill = false;
                    EditConfig.LineWidth = AppSettings.EditThinLineWidth;
                    break;
            }
        }

        private void OnSelectedFontSizeChanged()
        {
            // Zero or negative sizes are ignored, so a failed parse or an unset value never
            // reaches EditConfig.
            if (SelectedFontSize > 0)
            {
                if (RecEditMode == EditMode.Index)
                {
                    EditConfig.IndexTextSize = SelectedFontSize;
                }
                else
                {
                    EditConfig.FontSize = SelectedFontSize;
                }
            }
        }

        private void OnSelectedColorChanged()
        {
            if (RecEditMode == EditMode.Highlighter)
            {
                EditConfig.HighlightColor = SelectedColor;
            }
            else
            {
                EditConfig.LineColor = SelectedColor;
            }
        }

        /// <summary>
        /// set edit mode, and highlight the button clicked button
        /// </summary>
        private void SetEditModeCommandImp(string param)
        {
            // While a key-driven change is active, toolbar clicks are dropped. The flag is cleared
            // as soon as the overlay reports the suspension is over.
            if (suspendSetEditMode)
            {
                if (EditWindow.CheckSetEditModeSuspendedByKey())
                {
                    return;
                }
                else
                {
                    suspendSetEditMode = false;
                }
            }
            // Unknown parameters leave the mode unchanged but still fall through to the focus
            // step.
            if (modesParams.ContainsKey(param))
            {
                RecEditMode = modesParams[param];
                if (RecEditMode == EditMode.Index)
                {
                    // Choosing Index from the toolbar restarts numbering through
                    // IndexElement.ResetIndex.
                    IndexElement.ResetIndex();
                }
            }
            if (RecEditMode != EditMode.None)
            {
                // Gives the overlay keyboard focus so drawing keys and shortcuts reach it.
                EditWindow.Focus();
            }
        }

        private void SetFontSizeCommandImp(string param)
        {
            int fontSize = 0;
            // Non-numeric parameters are ignored and the current size stays.
            if (Int32.TryParse(param, out fontSize))
            {
                SelectedFontSize = fontSize;
            }
        }


        private void CloseEditCommandImp()
        {
            // Cleared first so that a move already in progress does not reshow the toolbar when it
            // ends.
            editingBeforeMoving = false;
            UIRecOptions.Instance.Editing = false;
        }

        private void WhiteBoardCommandImp()
        {
            WhiteBoardMode = !WhiteBoardMode;
            // The overlay's whiteboard follows the toggled flag, and OnPropertyChanged also copies
            // it to UIRecOptions.
            EditWindow.OpenCloseWhiteBoard(WhiteBoardMode);
        }

        private void CloseCommandImp()
        {
            UIRecOptions.Instance.Editing = false;
        }

        private void ClearEditCommandImp()
        {
            EditWindow?.RemoveAllElements();
        }

        /// <summary>
        /// add delegate for edit window and set for edit window (setting should before add delegate)
        /// </summary>
        private void InitEdit()
        {
            // Dictionary.Add throws on a duplicate key, so this method must run once per instance;
            // the constructor is its only caller.
            modesParams.Add("None", EditMode.None);
            modesParams.Add("Rectangle", EditMode.Rectangle);
            modesParams.Add("Line", EditMode.Line);
            modesParams.Add("Highlighter", EditMode.Highlighter);
            modesParams.Add("Text", EditMode.Text);
            modesParams.Add("Brush", EditMode.Brush);
            modesParams.Add("Arrow", EditMode.Arrow);
            modesParams.Add("Ellipse", EditMode.Ellipse);
            modesParams.Add("Index", EditMode.Index);
            modesParams.Add("Clear", EditMode.Clear);

            // Picks the nearest named thickness. A width at or above the thick width is "Thick",
            // at or below the thin width is "Thin", and anything between is "Middle".
            LineThickness = EditConfig.LineWidth >= AppSettings.EditThickLineWidth ? "Thick" :
                EditConfig.LineWidth <= AppSettings.EditThinLineWidth ? "Thin" : "Middle";
            SelectedColor = EditConfig.LineColor;

            EditWindow.Hide();

            EditWindow.ChangeEditModeByKey += OnEditWindowChangeEditModeByKey;
            EditWindow.AltIncrease += OnEditWindowAltIncrease;
            EditWindow.WhiteBoardChange += OnEditWindowWhiteBoardChange;
            EditWindow.SetColorByKey += OnEditWindowSetColorByKey;
            EditWindow.ClearEdit += ClearEditCommandImp;

        }

        private void GetLastEdit()
        {
            // Each assignment goes through OnPropertyChanged, so the restored values also update
            // EditConfig and the overlay.
            RecEditMode = RecordImp.LastEditInfo.RecEditMode;
            LineThickness = RecordImp.LastEditInfo.LineThickness;
            SelectedColor = RecordImp.LastEditInfo.SelectedColor;
        }

        private void OnEditWindowWhiteBoardChange(bool ifWihiteBoard)
        {
            WhiteBoardMode = ifWihiteBoard;
            EditWindow.OpenCloseWhiteBoard(WhiteBoardMode);
        }

        private void OnEditWindowAltIncrease(bool add)
        {
            // In text modes Alt steps the font size; in drawing modes it steps the line thickness;
            // in None it does nothing.
            if (RecEditMode == EditMode.Text || RecEditMode == EditMode.Index)
            {
                int i = -1;
                //find current font size position
                for (i = 0; i < SupportedFontSizes.Length; i++)
                {
                    if (SupportedFontSizes[i] == SelectedFontSize)
                    {
                        break;
                    }
                }
                if (add)
                {
                    // Example: size 20 sits at index 2, so increasing gives 28; at 72 (the last
                    // entry) nothing changes.
                    if (i >= 0 && i < SupportedFontSizes.Length - 1)
                    {
                        SelectedFontSize = SupportedFontSizes[i + 1];
                    }
                }
                else
                {
                    // Example: size 20 at index 2 decreases to 18; at 16 (index 0) nothing
                    // changes.
                    if (i > 0 && i < SupportedFontSizes.Length)
                    {
                        SelectedFontSize = SupportedFontSizes[i - 1];
                    }
                }
            }
            else if (RecEditMode != EditMode.None)
            {
                if (LineThickness == "Thick")
                {
                    LineThickness = add ? "Thick" : "Middle";
                }
                else if (LineThickness == "Thin")
                {
                    LineThickness = add ? "Middle" : "Thin";
                }
                else
                {
                    // "Middle" and "Fill" both land here, moving to "Thick" on increase or "Thin"
                    // on decrease.
                    LineThickness = add ? "Thick" : "Thin";
                }
            }
        }

        private void OnEditWindowChangeEditModeByKey(EditMode mode, bool suspendChangeMode)
        {
            RecEditMode = mode;
            // Stored so the next toolbar mode command can check with the overlay whether
            // key-driven mode should stay in force.
            suspendSetEditMode = suspendChangeMode;
        }

        private void OnEditWindowSetColorByKey(System.Windows.Media.Color color)
        {
            SelectedColor = color;
        }
    }
}
