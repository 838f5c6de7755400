using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Adorners
{
    /// <summary>
    /// Hosts a ResizeRotateChrome around a designer item.
    /// </summary>
    public class ResizeRotateAdorner : Adorner
    {
        #region constructor
        // Initializes a new instance of the ResizeRotateAdorner class.
        public ResizeRotateAdorner(FrameworkElement designerItem)
        : base(designerItem)
        {
            chrome = new ResizeRotateChrome();
            // The chrome binds to the adorned element itself, while Tag carries that element's own
            // data context for bindings that need the item model.
            chrome.DataContext = designerItem;
            chrome.Tag = designerItem.DataContext;
			
            // Registering the chrome in a VisualCollection owned by this adorner makes it a visual
            // child; without it the chrome is never rendered or hit-tested.
            visuals = new VisualCollection(this);
            visuals.Add(chrome);
        }
        #endregion

        #region Protected Member Methods
        // Returns the number of visual children.
        protected override int VisualChildrenCount
        {
            get
            {
                return visuals.Count;
            }
        }
        // Arranges the controls of the ResizeRotateChrome.
        protected override Size ArrangeOverride(Size arrangeBounds)
        {
            // The chrome fills exactly the adorned element's bounds, so its handles line up with
            // the item's edges.
            chrome.Arrange(new Rect(arrangeBounds));
            return arrangeBounds;
        }
        // Returns the visual child at the specified index.
        protected override Visual GetVisualChild(int index)
        {
            // Index is trusted to be below VisualChildrenCount; the collection throws for anything
            // else.
            return visuals[index];
        }
        #endregion

        #region Private Constants and Readonly Members
        private VisualCollection visuals;
        private ResizeRotateChrome chrome;
        #endregion
    }
}
