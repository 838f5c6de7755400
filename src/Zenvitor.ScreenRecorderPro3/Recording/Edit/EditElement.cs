/*
 * Base for every annotation shape on the edit board. It keeps a position and size, a selection
 * flag and a DrawingVisual that each subclass's Draw fills, and it inherits named fields from
 * FieldsAggregater. The position and size setters raise PropertyChanged only when the value
 * changes. While an element is selected it listens to EditConfig, and each change is copied into
 * the matching field through the undoable SetFieldValue, which gives the old value to the Parent
 * as a FieldChangedMemto before overwriting it. The virtual mouse and list hooks are empty here
 * and are overridden by the shapes that need them.
 */
using System;
using System.ComponentModel;
using System.Windows.Media;
using System.Windows;
using System.Collections.Generic;
using Zenvitor.ScreenRecorderPro3.Helpers;

namespace Zenvitor.ScreenRecorderPro3.Recording.Edit {
    public abstract class EditElement : FieldsAggregater, INotifyPropertyChanged {
        #region Public Properties
        public IEditElementParent Parent {
            get;
            set;
        }

        /// <summary>
        /// 在UserControl中单击后立即调用DrawAsync重绘
        /// </summary>
        public bool DrawOnClick {
            get;
            protected set;
        }

        /// <summary>
        /// 标识控件是否可移动
        /// </summary>
        public bool CanMove {
            get;
            protected set;
        }

        public bool Selected {
            get {
                return this.selected;
            }
            set {
                // Only a real change runs OnSelectedChanged, so assigning the same value again
                // does not register the EditConfig handler a second time.
                if (this.selected != value) {
                    this.selected = value;
                    this.OnSelectedChanged();
                }
            }
        }

        public DrawingVisual Visual {
            get {
                return this.visual;
            }
        }

        public double Left {
            get {
                return this.left;
            }
            set {
                SetValue(ref this.left, value, "Left");
            }
        }

        public double Top {
            get {
                return this.top;
            }
            set {
                SetValue(ref this.top, value, "Top");
            }
        }

        public double Width {
            get {
                return this.width;
            }
            set {
                SetValue(ref this.width, value, "Width");
            }
        }

        public double Height {
            get {
                return this.height;
            }
            set {
                SetValue(ref this.height, value, "Height");
            }
        }

        public double Right {
            get {
                // Width and Height may be negative, so Right can be less than Left and Bottom less
                // than Top; DrawingBounds gives the normalized box.
                return Left + Width;
            }
        }

        public double Bottom {
            get {
                return Top + Height;
            }
        }

        public Rect DrawingBounds {
            get {
                double left = Left, top = Top, width = Width, hieght = Height;
                // Negative sizes are normalized: Left 100 with Width -30 gives a rect starting at
                // 70 with width 30, and Height is handled the same way.
                if (width < 0) {
                    left += width;
                    width = -width;
                }
                if (hieght < 0) {
                    top += hieght;
                    hieght = -hieght;
                }
                return new Rect(left, top, width, hieght);
            }
        }
        #endregion

        #region Private Members
        private bool selected;
        private double left;
        private double top;
        private double width;
        private double height;
        /// <summary>
        /// Created once per element and exposed through Visual; each Draw replaces its content
        /// through RenderOpen.
        /// </summary>
        private DrawingVisual visual = new DrawingVisual();
        #endregion

        /// <summary>
        /// By default an element is neither redrawn on click nor movable; subclasses turn these on
        /// in their own constructors.
        /// </summary>
        public EditElement() {
            this.DrawOnClick = false;
            this.CanMove = false;
        }
        #region Public Event
        /// <summary>
        /// 发生属性改变时调用
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = (o, e) => { };
        #endregion

        #region Public Methods
        /// <summary>
        /// CanMove为true的控件必须重载Show虚函数，该函数在第一次鼠标单击该控件时调用
        /// </summary>
        public virtual void Show() {
        }

        /// <summary>
        /// 通过此函数绘制，绘制时需要使用Visual - DrawingVisual对象。
        /// 先调用：DrawingContext dc = Visual.RenderOpen();
        /// 绘制其他信息
        /// 然后调用: dc.Close();
        /// </summary>
        public abstract void Draw();

        /// <summary>
        /// 当Board拦截到Editing事件，且当前选中的是该对象时调用
        /// </summary>
        public virtual void HandleDrawingMouseDown(Point pt) { }
        /// <summary>
        /// 当Board拦截到Editing事件，且当前选中的是该对象时调用
        /// </summary>
        public virtual void HandleDrawingMouseMove(Point pt) { }
        /// <summary>
        /// 当Board拦截到Editing事件，且当前选中的是该对象时调用
        /// </summary>
        public virtual void HandleDrawingMouseUp(Point pt) {}

        /// <summary>
        /// 会继续传递Element的感应函数, 控件进入列表后触发该函数
        /// </summary>
        public virtual void OnAdded() {
        
        }

        /// <summary>
        /// 将自己选择为当前Element后会调用该函数
        /// </summary>
        public virtual void OnParentMouseLeftDown(double x, double y) {
        }


        /// <summary>
        /// 点击其他地方时调用该函数，控件可以做一些善后工作，比如文字输入控件自动失去光标错误
        /// </summary>
        public virtual void OnParentMouseLeftUp(double x, double y) {
        }

        /// <summary>
        /// 鼠标没有按下时调用
        /// </summary>
        public virtual void OnParentMouseMove(double x, double y) {
        
        }

        /// <summary>
        /// 移动控件
        /// </summary>
        public virtual void MoveBy(double dx, double dy) {
            // Goes through the Left and Top setters, so each axis that actually moves raises its
            // own PropertyChanged.
            this.Left += dx;
            this.Top += dy;
        }

        /// <summary>
        /// 当控件被重新恢复到控件列表的时候调用，这种状态只可能是删除的撤销
        /// </summary>
        public virtual void OnAddRestore() {
        }

        /// <summary>
        /// 控件从控件列表中被取消时调用，这种状态只可能是删除
        /// </summary>
        public virtual void OnDeleteRestore() {
        }

        /// <summary>
        /// 设置某个字段的值，并且可以Undo
        /// </summary>
        /// <param name="fieldName">字段名</param>
        /// <param name="fieldValue">字段值</param>
        /// <param name="canUndo">是否可以Undo</param>
        public void SetFieldValue(string fieldName, object fieldValue, bool canUndo) {
            // Names the element does not have are ignored, and no undo entry is made for them.
            if (HasField(fieldName)) {

                if (canUndo) {
                    // The old value must be read before the set below, or the memento would hold
                    // the new value.
                    MakeFieldChangedUndoable(fieldName, GetFieldValue(fieldName));
                }

                SetFieldValue(fieldName, fieldValue);
            }
        }
        #endregion

        #region Protected Methods
        /// <summary>
        /// 提供重载使得可以生成Memto
        /// </summary>
        protected virtual void MakeFieldChangedUndoable(string fieldName, object oldValue) {
            // Without a Parent no undo record is made, but SetFieldValue still applies the new
            // value.
            if (this.Parent != null) {
                this.Parent.MakeUndoable(new FieldChangedMemto(this, fieldName, oldValue));
            }
        }
        #endregion

        #region Private Methods
        private void OnSelectedChanged() {
            if (this.Selected) {
                // Only selected elements follow EditConfig changes; unselecting detaches the
                // handler, so later config edits leave this element alone.
                EditConfig.RegisterPropertyChangedHanler(this.OnEditConfigChanged);
            } else {
                EditConfig.UnregisterPropertyChangedHanler(this.OnEditConfigChanged);
            }

            // Unlike the position and size setters, this raise passes the element itself as the
            // sender.
            this.PropertyChanged(this, new PropertyChangedEventArgs("Selected"));
        }

        protected void OnEditConfigChanged(EditConfigEventArgs e) {
            // Every config change applied here is undoable, and keys this element lacks are
            // skipped.
            if (HasField(e.Name)) {
                SetFieldValue(e.Name, e.Value, true);
            }
        }
        
        private void SetValue<T>(ref T field, T value, string propertyName) {
            // Uses the default comparer, so an equal value raises nothing; the sender passed to
            // handlers is null for these property names.
            if (!EqualityComparer<T>.Default.Equals(field, value)) {
                field = value;
                PropertyChanged(null, new PropertyChangedEventArgs(propertyName));
            }
        }
        #endregion
    }
}
