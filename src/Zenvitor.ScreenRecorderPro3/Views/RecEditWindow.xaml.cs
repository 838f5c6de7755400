/*
 * Hosts an annotation layer over the screen: the window is sized to span all screens and holds a
 * RecEditBoard (DrawingCanvas) that draws in the current EditMode, plus an optional second board
 * used as a whiteboard. Keyboard input, either from this window's preview key events or forwarded
 * through CallKeyDown and CallKeyUp, is turned into mode changes, pen size changes, colours, undo,
 * redo and clear requests, which are mostly raised as events for the owner to act on. Changes to
 * EditMode and EditRegion are broadcast through EditModeChanged and EditRegionChanged, to which
 * each board subscribes. Undo, redo and clear act on the whiteboard while it exists, otherwise on
 * DrawingCanvas.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using Zenvitor.ScreenRecorderPro3.Drawing;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Recording.Edit;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Interaction logic for RecEditWindow.xaml
    /// </summary>
    public partial class RecEditWindow : Window
    {
        /// <summary>
        /// All events start with an empty handler, so they can be raised without a null check even
        /// when nobody subscribed.
        /// </summary>
        public event EventHandler EditModeChanged = delegate { };

        public event EventHandler EditRegionChanged = delegate { };

        public event Action<EditMode, bool> ChangeEditModeByKey = delegate { };

        public event Action<bool> AltIncrease = delegate { };

        public event Action<Color> SetColorByKey = delegate { };

        public event Action<bool> WhiteBoardChange = delegate { };
        public event Action ClearEdit = () => { };

        /// <summary>
        /// Order used by Tab to cycle drawing modes; after the last entry it wraps to the first.
        /// </summary>
        private static List<EditMode> editModeLoop = new List<EditMode>
        {
            EditMode.Brush, EditMode.Highlighter, EditMode.Line, EditMode.Arrow, EditMode.Rectangle, EditMode.Ellipse, EditMode.Index, EditMode.Text
        };

        /// <summary>
        /// Starts empty; UpdateClip compares it against the window bounds to decide whether to
        /// clip.
        /// </summary>
        private Rect editRegion = Rect.Empty;

        public Rect EditRegion
        {
            get
            {
                return editRegion;
            }
            // Raises EditRegionChanged before recomputing the clip, so subscribed boards see the
            // new region first.
            set
            {
                editRegion = value;
                EditRegionChanged(this, EventArgs.Empty);
                UpdateClip();
            }
        }

        public Rect ControlRegion { get; set; }

        public bool EnableEditOperation { get; set; } = true;

        private EditMode editMode;

        public EditMode EditMode
        {
            get { return editMode; }
            // Assigning the current value does nothing: no deselect, no event, no transparency
            // change.
            set
            {
                if (editMode != value)
                {
                    editMode = value;

                    if (editMode == EditMode.None)
                    {
                        ModeBeforeKey = EditMode.None;
                    }

                    // Any selected element is deselected before listeners learn of the new mode.
                    elements.DeSelect();

                    EditModeChanged(this, EventArgs.Empty);

                    // Transparency is switched on through WindowExt.SetTransparent only while no
                    // drawing mode is active.
                    WindowExt.SetTransparent(this, EditMode == EditMode.None);
                }
            }
        }

        /// <summary>
        /// Mode to restore before an undo or redo; cleared to None whenever the mode becomes None
        /// or the mode key is released.
        /// </summary>
        private EditMode ModeBeforeKey { get; set; }

        public bool ShiftIsDown
        {
            get
            {
                return shiftIsDown;
            }

            private set
            {
                shiftIsDown = value;
            }
        }

        public RecEditBoard DrawingCanvas { get; set; }

        /// <summary>
        /// Key or key pair that last changed the mode through RaiseChangeEditModeByKey; Key.None
        /// means no such key is being tracked.
        /// </summary>
        private Tuple<Key, Key> modeKey = new Tuple<Key, Key>(Key.None, Key.None);

        private bool shiftIsDown;

        /// <summary>
        /// The whiteboard board; non-null only between opening and closing the whiteboard.
        /// </summary>
        private RecEditBoard editBoard;

        private ElementsList elements = new ElementsList();

        private Dictionary<Key, EditMode> keyEditModes = new Dictionary<Key, EditMode>();

        private bool isWhitebaordOpen;

        private RecEditWindowViewModel vm = new RecEditWindowViewModel();

        /// <summary>
        /// Debug mode leaves the window non-topmost. UpdateMouseCursor is subscribed before the
        /// canvas handler, so the cursor changes first when the mode changes.
        /// </summary>
        public RecEditWindow()
        {
            InitializeComponent();

            Loaded += OnLoaded;

            Topmost = !App.IsDebugMode;

            EditModeChanged += UpdateMouseCursor;

            // Focus on becoming visible so the preview key handlers receive input.
            IsVisibleChanged += (a, c) =>
            {
                if (IsVisible)
                {
                    Focus();
                }
            };

            // DrawingCanvas is created with the still-empty EditRegion and mode None, and later
            // learns both through the events it subscribes to below.
            DrawingCanvas = new RecEditBoard(false, EditRegion, EditMode.None)
            {
                HorizontalAlignment = HorizontalAlignment.Stretch,
                VerticalAlignment = VerticalAlignment.Stretch
            };

            gridRoot.Children.Add(DrawingCanvas);

            EditModeChanged += DrawingCanvas.EditModeChangeEvent;
            EditRegionChanged += DrawingCanvas.UpdateRegionEvent;
        }

        /// <summary>
        /// Lets another window forward its key presses; returns true when the key was consumed.
        /// </summary>
        public bool CallKeyDown(KeyEventArgs e)
        {
            return ProcessKeyDown(e);
        }

        public void CallKeyUp(KeyEventArgs e)
        {
            ProcessKeyUp(e);
        }

        /// <summary>
        /// Returns whether the key(s) recorded by the last key-driven mode change are still held,
        /// read live from Keyboard.IsKeyDown. With a pair, both must be down. When released, the
        /// tracking and ModeBeforeKey are reset, so later calls return false until another key
        /// changes the mode. If the tracked key is a Shift key, ShiftIsDown is refreshed as a side
        /// effect.
        /// </summary>
        public bool CheckSetEditModeSuspendedByKey()
        {
            var key1 = modeKey.Item1;
            var key2 = modeKey.Item2;

            if (key1 == Key.None)
            {
                return false;
            }

            var isDown = Keyboard.IsKeyDown(key1);
            if (key1 == Key.LeftShift || key1 == Key.RightShift)
                ShiftIsDown = isDown;
            if (key2 != Key.None)
            {
                isDown &= Keyboard.IsKeyDown(key2);
            }

            if (!isDown)
            {
                modeKey = new Tuple<Key, Key>(Key.None, Key.None);
                ModeBeforeKey = EditMode.None;
            }

            return isDown;
        }
        
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            base.OnClosing(e);

            // Cleanup runs only if no handler cancelled the close: the whiteboard is closed and
            // the canvas cleared before the window goes away.
            if (!e.Cancel)
            {
                OpenCloseWhiteBoard(false);

                DrawingCanvas?.RemoveAllElements(false);
                InvalidateVisual();
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // The window covers the union of all screens, converted to device-independent units.
            WindowExt.SetBounds(this, ScreenHelper.GetAllScreenBounds().ToDeviceIndependentRect());
            WindowExt.SetTransparent(this, EditMode == EditMode.None);
        }

        /// <summary>
        /// 同步editRegion信息到portal界面，以向用户展示编辑范围
        /// 使用剪切来实现
        /// </summary>
        private void UpdateClip()
        {
            // A null Clip means no clipping, used when the edit region equals the window bounds.
            Geometry geometry = null;

            var bound = WindowExt.GetBounds(this);
            if (editRegion != bound)
            {
                var r = editRegion;
                // Translates the region from screen coordinates into window coordinates. Example:
                // bounds left -1920, top 0 and a region at (100, 50, 800x600) give a clip rect at
                // (2020, 50, 800x600).
                geometry = new RectangleGeometry { Rect = new Rect(r.Left - bound.Left, r.Top - bound.Top, r.Width, r.Height) };
            }

            if (DrawingCanvas != null)
            {
                DrawingCanvas.drawingCanvas.Clip = geometry;
            }
        }

        #region Key Event

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            base.OnPreviewKeyDown(e);
            // Marking the event handled when ProcessKeyDown consumes the key stops it from
            // reaching controls inside the window.
            e.Handled = ProcessKeyDown(e);
        }

        protected override void OnPreviewKeyUp(KeyEventArgs e)
        {
            base.OnPreviewKeyUp(e);
            ProcessKeyUp(e);
        }

        /// <summary>
        /// Returns true when the key was consumed. Alt combinations are matched on SystemKey,
        /// because WPF reports Key.System in Key while Alt is held. Modifiers must be exactly Alt,
        /// so Ctrl+Alt or Shift+Alt fall through and return false.
        /// </summary>
        private bool ProcessKeyDown(KeyEventArgs e)
        {
            if (e.Key == Key.LeftShift || e.Key == Key.RightShift)
            {
                ShiftIsDown = true;
                return true;
            }

            // Tab reports the next mode in the cycle and requests it through ChangeEditModeByKey;
            // the mode itself changes only if a handler sets EditMode.
            if (e.Key == Key.Tab)
            {
                var editMode = GetNextEditModeInLoop();
                SetGraffitiBehaviors(editMode);
                RaiseChangeEditModeByKey(e.Key, Key.None, editMode, true);
                return true;
            }

            // Alt with plus or minus (main keyboard or numpad) raises AltIncrease with true or
            // false.
            if ((e.SystemKey == Key.Add || e.SystemKey == Key.OemPlus) && e.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                AltIncrease(true);
                return true;
            }

            if ((e.SystemKey == Key.Subtract || e.SystemKey == Key.OemMinus) && e.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                AltIncrease(false);
                return true;
            }

            if (e.SystemKey == Key.M && e.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                // Alt+M requests mode None.
                RaiseChangeEditModeByKey(e.Key, Key.None, EditMode.None, true);
                GraffitiBehaviors("None");
                return true;
            }

            if (e.SystemKey == Key.P && e.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                RaiseChangeEditModeByKey(e.Key, Key.None, EditMode.Brush, true);
                GraffitiBehaviors("Brush");
                return true;
            }

            if (e.SystemKey == Key.H && e.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                RaiseChangeEditModeByKey(e.Key, Key.None, EditMode.Highlighter, true);
                GraffitiBehaviors("Highlighter");
                return true;
            }

            if (e.SystemKey == Key.L && e.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                RaiseChangeEditModeByKey(e.Key, Key.None, EditMode.Line, true);
                GraffitiBehaviors("Line");
                return true;
            }

            if (e.SystemKey == Key.R && e.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                RaiseChangeEditModeByKey(e.Key, Key.None, EditMode.Rectangle, true);
                GraffitiBehaviors("Rectangle");
                return true;
            }

            if (e.SystemKey == Key.A && e.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                RaiseChangeEditModeByKey(e.Key, Key.None, EditMode.Arrow, true);
                GraffitiBehaviors("Arrow");
                return true;
            }

            if (e.SystemKey == Key.E && e.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                RaiseChangeEditModeByKey(e.Key, Key.None, EditMode.Ellipse, true);
                GraffitiBehaviors("Ellipse");
                return true;
            }

            if (e.SystemKey == Key.I && e.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                RaiseChangeEditModeByKey(e.Key, Key.None, EditMode.Text, true);
                GraffitiBehaviors("Text");
                return true;
            }

            if (e.SystemKey == Key.O && e.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                RaiseChangeEditModeByKey(e.Key, Key.None, EditMode.Index, true);
                GraffitiBehaviors("Index");
                return true;
            }

            // 白画板快捷键Alt + W
            if (e.SystemKey == Key.W && e.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                // The whiteboard action is reported only when opening. The event asks for the
                // opposite state; isWhitebaordOpen changes only when OpenCloseWhiteBoard is
                // called.
                if (isWhitebaordOpen == false)
                {
                    GraffitiBehaviors("Whitebaord");
                }
                WhiteBoardChange(!isWhitebaordOpen);
                return true;
            }

            // 清空所有标注快捷键Alt + C
            if (e.SystemKey == Key.C && e.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                // Clearing is left to the ClearEdit subscribers; this window does not remove
                // elements here.
                ClearEdit();
                GraffitiBehaviors("Clear");
                return true;
            }

            return false;
        }

        /// <summary>
        /// Maps a mode to the label GraffitiBehaviors expects; modes without a case report nothing.
        /// </summary>
        private void SetGraffitiBehaviors(EditMode editMode)
        {
            switch (editMode)
            {
                case EditMode.None:
                    GraffitiBehaviors("None");
                    break;
                case EditMode.Brush:
                    GraffitiBehaviors("Brush");
                    break;
                case EditMode.Highlighter:
                    GraffitiBehaviors("Highlighter");
                    break;
                case EditMode.Line:
                    GraffitiBehaviors("Line");
                    break;
                case EditMode.Rectangle:
                    GraffitiBehaviors("Rectangle");
                    break;
                case EditMode.Arrow:
                    GraffitiBehaviors("Arrow");
                    break;
                case EditMode.Ellipse:
                    GraffitiBehaviors("Ellipse");
                    break;
                case EditMode.Text:
                    GraffitiBehaviors("Text");
                    break;
                case EditMode.Index:
                    GraffitiBehaviors("Index");
                    break;
                case EditMode.Clear:
                    GraffitiBehaviors("Clear");
                    break;
            }
        }

        /// <summary>
        /// Submits a fixed label through WpsBehavior.SubmitWpsBehaviorData for each known key;
        /// unknown keys are ignored.
        /// </summary>
        private void GraffitiBehaviors(string key)
        {
            switch (key)
            {
                case "None":
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "pointer");
                    break;
                case "Brush":
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "pen");
                    break;
                case "Highlighter":
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "highlight");
                    break;
                case "Line":
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "line");
                    break;
                case "Arrow":
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "arrow");
                    break;
                case "Rectangle":
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "rectangle");
                    break;
                case "Ellipse":
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "oval");
                    break;
                case "Index":
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "num");
                    break;
                case "Text":
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "text");
                    break;
                case "Whitebaord":
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "whiteboard");
                    break;
                case "Undo":
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "Revoke");
                    break;
                case "Clear":
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "Clear");
                    break;
                default:
                    break;
            }


        }

        /// <summary>
        /// Returns the mode after the current one in editModeLoop. None or a mode not in the list
        /// (IndexOf gives -1) yields Brush, and Text at the last index wraps to Brush. Example:
        /// Rectangle at index 4 gives Ellipse.
        /// </summary>
        private EditMode GetNextEditModeInLoop()
        {
            if (EditMode == EditMode.None)
            {
                return editModeLoop[0];
            }

            int index = editModeLoop.IndexOf(EditMode);
            if (index >= 0 && index < editModeLoop.Count - 1)
            {
                return editModeLoop[index + 1];
            }
            else
            {
                return editModeLoop[0];
            }
        }

        /// <summary>
        /// Actions run on key release. Later checks are skipped once one matches, and all except
        /// the Shift, undo and redo checks ignore modifiers.
        /// </summary>
        private void ProcessKeyUp(KeyEventArgs e)
        {
            if (e.Key == Key.LeftShift || e.Key == Key.RightShift)
            {
                ShiftIsDown = false;
                return;
            }
            // && binds tighter than ||, so Backspace undoes with any modifiers, while Z needs
            // exactly Ctrl.
            if (e.Key == Key.Back || e.Key == Key.Z && e.KeyboardDevice.Modifiers == ModifierKeys.Control)
            {
                // Only Ctrl+Z restores ModeBeforeKey, passing false as the suspend flag; Backspace
                // skips the restore but still clears it.
                if (e.Key == Key.Z && ModeBeforeKey != EditMode.None)
                {
                    RaiseChangeEditModeByKey(Key.None, Key.None, ModeBeforeKey, false);
                }
                ModeBeforeKey = EditMode.None;
                GraffitiBehaviors("Undo");
                Undo();
                return;
            }
            if (e.Key == Key.Y && e.KeyboardDevice.Modifiers == ModifierKeys.Control)
            {
                if (ModeBeforeKey != EditMode.None)
                {
                    RaiseChangeEditModeByKey(Key.None, Key.None, ModeBeforeKey, false);
                }
                ModeBeforeKey = EditMode.None;
                // Redo goes to the whiteboard while it is open, otherwise to DrawingCanvas.
                if (editBoard != null)
                {
                    editBoard.Redo();
                }
                else
                {
                    DrawingCanvas?.Redo();
                }

                return;
            }
            if (e.Key == Key.Delete)
            {
                RemoveAllElements();
                return;
            }
            // R, G and B raise SetColorByKey with red, green and blue.
            if (e.Key == Key.R)
            {
                SetColorByKey(Colors.Red);
                return;
            }
            if (e.Key == Key.G)
            {
                SetColorByKey(Colors.Green);
                return;
            }
            if (e.Key == Key.B)
            {
                SetColorByKey(Colors.Blue);
                return;
            }
        }

        /// <summary>
        /// Records the keys before raising, so a handler can already query
        /// CheckSetEditModeSuspendedByKey against them.
        /// </summary>
        private void RaiseChangeEditModeByKey(Key key1, Key key2, EditMode editMode, bool suspendSetMode)
        {
            modeKey = new Tuple<Key, Key>(key1, key2);
            ChangeEditModeByKey(editMode, suspendSetMode);
        }

        #endregion Key Event

        private void UpdateMouseCursor(object sender, EventArgs e)
        {
            Cursor = EditMode == EditMode.None ? Cursors.Arrow : WpfCustomCursors.RecEditCross;
            UpdateLayout(); // the cursor did not update immediately
        }

        #region Element operation
        /// <summary>
        /// Routes to the whiteboard while it is open, otherwise to DrawingCanvas.
        /// </summary>
        public void Undo()
        {
            if (editBoard != null)
            {
                editBoard.Undo();
            }
            else
            {
                DrawingCanvas?.Undo();
            }
        }

        /// <summary>
        /// Same routing as Undo; clears only the active board, leaving the other one's elements
        /// untouched.
        /// </summary>
        public void RemoveAllElements()
        {
            if (editBoard != null)
            {
                editBoard.RemoveAllElements(false);
            }
            else if (DrawingCanvas != null)
            {
                DrawingCanvas.RemoveAllElements(false);
            }
        }

        #endregion Element operation

        #region White board

        /// <summary>
        /// Repeating the current state returns early, so boards are never added or subscribed
        /// twice. Opening creates the board with the current region and mode, sizes it, subscribes
        /// it to both events and adds it to gridRoot. Closing unsubscribes it, clears it, removes
        /// gridRoot child index 1, which relies on the board being the second child, and drops the
        /// reference.
        /// </summary>
        public void OpenCloseWhiteBoard(bool isOpen)
        {
            if (isWhitebaordOpen == isOpen)
                return;

            isWhitebaordOpen = isOpen;

            // Mirrors the whiteboard state into the view model's recording options.
            vm.UIRecOptions.IsInWhiteBoard = isWhitebaordOpen;

            if (isOpen)
            {
                if (editBoard == null)
                {
                    editBoard = new RecEditBoard(true, EditRegion, EditMode);
                }
                UpdateEditBoard();

                EditModeChanged += editBoard.EditModeChangeEvent;
                EditRegionChanged += editBoard.UpdateRegionEvent;

                gridRoot.Children.Add(editBoard);
            }
            else if (gridRoot.Children.Count > 1)
            {
                EditModeChanged -= editBoard.EditModeChangeEvent;
                EditRegionChanged -= editBoard.UpdateRegionEvent;

                editBoard.RemoveAllElements(false);
                gridRoot.Children.Remove(gridRoot.Children[1]);

                editBoard = null;
            }

            UpdateLayout();
        }

        /// <summary>
        /// Positions the whiteboard over EditRegion, enlarged by an offset on every side (6 when
        /// DpiHelper.Scaled, else 2). Example: bounds at (-1920, 0), region at (100, 50, 800x600),
        /// offset 2 give margin (2018, 48) and size 804x604. Does nothing while no whiteboard
        /// exists.
        /// </summary>
        public void UpdateEditBoard()
        {
            if (editBoard != null)
            {
                var bound = WindowExt.GetBounds(this);

                var offset = DpiHelper.Scaled ? 6 : 2;

                var region = new Rect(EditRegion.Left - bound.Left - offset, EditRegion.Top - bound.Top - offset,
                    EditRegion.Width + offset * 2, EditRegion.Height + offset * 2);

                editBoard.Margin = new Thickness(region.Left, region.Top, 0, 0);
                editBoard.Height = region.Height;
                editBoard.Width = region.Width;
            }
        }

        #endregion White board
    }
}
