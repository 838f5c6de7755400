
namespace Zenvitor.ScreenRecorderPro3.Recording.Edit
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

        /// <summary>
        /// Undoing an add removes the element and returns the opposite step, so redo can put it
        /// back.
        /// </summary>
        public IEditMemto Restore()
        {
            var newMemto = new DeleteElementMemto(parent, element);

            // The false argument is passed to RemoveElement here, so the removal runs differently
            // from a normal delete.
            parent.RemoveElement(element, false);

            element.OnAddRestore();

            return newMemto;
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

        /// <summary>
        /// Undoing a delete re-adds the same element instance and returns an add step for redo.
        /// </summary>
        public IEditMemto Restore()
        {
            var newMemto = new AddElementMemto(parent, element);

            parent.AddElement(element, false);

            element.OnDeleteRestore();

            return newMemto;
        }
    }
    public class FieldChangedMemto : IEditMemto
    {
        private EditElement element;
        private string fieldName = "";
        private object fieldValue;

        public FieldChangedMemto(EditElement element, string fieldName, object fieldValue)
        {
            this.element = element;
            this.fieldName = fieldName;
            this.fieldValue = fieldValue;
        }

        /// <summary>
        /// Captures the current value before overwriting it, so the returned step swaps the value
        /// back.
        /// </summary>
        public IEditMemto Restore()
        {
            // Returns null when the element lacks the field, so callers must handle a missing redo
            // step.
            if (element == null || !element.HasField(fieldName))
            {
                return null;
            }

            var newMemto = new FieldChangedMemto(element, fieldName, element.GetFieldValue(fieldName));

            element.SetFieldValue(fieldName, fieldValue, false);

            return newMemto;
        }
    }
}
