/*
 * Undo and redo steps for element edits. Each Restore applies its stored state and returns the
 * memento that would reverse it, so an add yields a delete and a delete yields an add. A caller
 * can therefore move steps back and forth between undo and redo lists.
 */
namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
    public class AddElementMemto : IEditMemto
    {
        private IEditElementParent parent;
        private EditElement element;
        
        public AddElementMemto(IEditElementParent parent, EditElement element)
        {
            this.parent = parent;
            this.element = element;
        }

        public IEditMemto Restore()
        {
            // The inverse is built from the same parent and element before the removal.
            var memto = new DeleteElementMemto(parent, element);
            parent.RemoveElement(element, false);
            return memto;
        }
    }

    public class DeleteElementMemto : IEditMemto
    {
        private IEditElementParent parent;
        private EditElement element;

        public DeleteElementMemto(IEditElementParent parent, EditElement element)
        {
            this.parent = parent;
            this.element = element;
        }

        public IEditMemto Restore()
        {
            var memto = new AddElementMemto(parent, element);
            parent.AddElement(element, false);
            return memto;
        }
    }

    public class FieldChangedMemto : IEditMemto
    {
        private string fieldName = "";
        private object fieldValue;
        private EditElement element;

        public FieldChangedMemto(EditElement element, string fieldName, object fieldValue)
        {
            this.element = element;
            this.fieldName = fieldName;
            this.fieldValue = fieldValue;
        }

        public IEditMemto Restore()
        {
            // A missing element or field gives null, so no inverse step comes back.
            if (element == null || !element.HasField(fieldName))
            {
                return null;
            }
            // The current value is captured before it is overwritten, so the returned memento can
            // put it back.
            var memto = new FieldChangedMemto(element, fieldName, element.GetFieldValue(fieldName));
            element.SetFieldValue(fieldName, fieldValue, false);
            return memto;
        }
    }
}
