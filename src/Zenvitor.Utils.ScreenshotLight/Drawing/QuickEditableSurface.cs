/*
 * Keeps a static store of field values per drawing mode, shared by every surface instance, that
 * serves as defaults for new elements. Some modes map onto another mode's store through
 * GetPropertiesSharedMode. DirectlyChangeField writes a value into the store, the pending undrawn
 * element and the selected elements. CreateUndrawnElement either applies the store to a fresh
 * element or, the first time a mode is used, seeds the store from that element's own defaults. The
 * getters read values back, and the cutout modes pick their cursor from the stored line thickness.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// This Surface extends the default surface to implement methods that make it possible to directly change element fields.
    /// </summary>
    internal abstract class QuickEditableSurface : Surface
    {
        /// <summary>
        /// Line-thickness thresholds for the cutout cursors: 12 or less gives a small dot, 32 or
        /// more a large dot, and anything between a middle dot.
        /// </summary>
        public static readonly int BrushFilterWidthThin = 12;

        public static readonly int BrushFilterWidthMiddle = 20;

        public static readonly int BrushFilterWidthThick = 32;

        /// <summary>
        /// Static, so values chosen on one surface carry over to every other surface. Keys are
        /// modes after GetPropertiesSharedMode mapping.
        /// </summary>
        private static Dictionary<DrawingModes, Dictionary<FieldType, object>> fieldValues = new Dictionary<DrawingModes, Dictionary<FieldType, object>>();

        /// <summary>
        /// Provides a simple way to change a field value: if an object is currently selected - the value is changed. Else: the value is set as default value.
        /// </summary>
        /// <param name="fieldType">The field value that should be changed</param>
        /// <param name="value">The new value</param>
        public void DirectlyChangeField(FieldType fieldType, object value)
        {
            // Ignored when no drawing mode is active. The store is updated first, so an undrawn
            // element created below already picks up the new value.
            if (this.drawingMode == DrawingModes.None)
            {
                return;
            }

            this.UpdateFieldValues(fieldType, value);

            // if an undrawn element is present, also update its field (if present)
            if (this.undrawnElement == null)
            {
                // When no undrawn element exists, creating one copies the store, which already
                // holds the new value.
                this.CreateUndrawnElement();
            }
            else if (this.undrawnElement.HasField(fieldType))
            {
                this.undrawnElement.SetFieldValue(fieldType, value);
            }

            // check is any elements are selected, and update the appropriate ones
            if (this.HasSelectedElements)
            {
                // Selected elements that are not DrawableContainer, or that lack this field, are
                // skipped.
                foreach (var drawableContainer in this.selectedElements)
                {
                    var dtoAdorner = drawableContainer as DrawableContainer;
                    if (dtoAdorner == null || !dtoAdorner.HasField(fieldType))
                    {
                        continue;
                    }

                    dtoAdorner.SetFieldValue(fieldType, value);
                }
            }
        }

        /// <summary>
        /// Unlike the int and bool getters, this one never creates an undrawn element. It returns
        /// Color.Empty when the mode has no entry, the field is missing, or the stored value is not
        /// a Color.
        /// </summary>
        public Color DirectlyGetFieldValueAsColor(FieldType fieldType)
        {
            if (this.UndrawnElement == null)
            {
                Dictionary<FieldType, object> values;
                object stored;
                if (fieldValues.TryGetValue(this.GetPropertiesSharedMode(this.DrawingMode), out values) && values.TryGetValue(fieldType, out stored) && stored is Color)
                {
                    return (Color)stored;
                }

                return Color.Empty;
            }

            return this.UndrawnElement.GetFieldValueAsColor(fieldType);
        }

        /// <summary>
        /// Creates the undrawn element if needed so the value can be read from it, initialised from
        /// the store.
        /// </summary>
        public int DirectlyGetFieldValueAsInt(FieldType fieldType)
        {
            if (this.UndrawnElement == null)
            {
                this.CreateUndrawnElement();
            }

            return this.UndrawnElement.GetFieldValueAsInt(fieldType);
        }

        public bool DirectlyGetFieldValueAsBool(FieldType fieldType)
        {
            if (this.UndrawnElement == null)
            {
                this.CreateUndrawnElement();
            }

            return this.UndrawnElement.GetFieldValueAsBool(fieldType);
        }

        /// <summary>
        /// The selection is cleared before export.
        /// </summary>
        protected override void OnExporting()
        {
            base.OnExporting();
            this.DeselectAllElements();
        }

        /// <summary>
        /// Disposes any previous undrawn element first. Modes that produce no element leave it
        /// null. Example: the first use of a mode stores every field the new element already has a
        /// value for, and later uses copy those stored values onto each new element.
        /// </summary>
        protected override void CreateUndrawnElement()
        {
            if (this.undrawnElement != null)
            {
                this.undrawnElement.Dispose();
                this.undrawnElement = null;
            }

            this.undrawnElement = this.CreateNewElementByDrawingMode(this.DrawingMode);
            if (null == this.undrawnElement)
            {
                return;
            }

            var propertiesMode = this.GetPropertiesSharedMode(this.DrawingMode);
            if (fieldValues.ContainsKey(propertiesMode))
            {
                foreach (var item in fieldValues[propertiesMode])
                {
                    this.undrawnElement.SetFieldValue(item.Key, item.Value);
                }
            }
            else
            {
                var modeValues = new Dictionary<FieldType, object>();
                var fields = this.undrawnElement.GetFields();
                foreach (var item in fields)
                {
                    if (this.undrawnElement.HasFieldValue(item.FieldType))
                    {
                        modeValues.Add(item.FieldType, this.undrawnElement.GetFieldValue(item.FieldType));
                    }
                }

                fieldValues.Add(propertiesMode, modeValues);
            }
        }

        /// <summary>
        /// The GDIEffectHoly check uses the current DrawingMode, not the argument. For the three
        /// cutout modes, the stored thickness picks the dot cursor; example: 20 is above 12 and
        /// below 32, so MidDot. A missing mode or thickness gives the default cursor, and so does a
        /// non-int value, because the failed cast is caught.
        /// </summary>
        protected override Cursor GetDrawingCursor(DrawingModes drawingMode)
        {
            if (this.DrawingMode == DrawingModes.GDIEffectHoly)
            {
                return CustomCursors.Cross;
            }

            switch (drawingMode)
            {
                case DrawingModes.EditTools_CutoutColor:
                case DrawingModes.EditTools_CutoutCursor:
                case DrawingModes.EditTools_CutoutText:
                    break;
                default:
                    return base.GetDrawingCursor(drawingMode);
            }

            drawingMode = this.GetPropertiesSharedMode(drawingMode);
            if (fieldValues.ContainsKey(drawingMode))
            {
                if (fieldValues[drawingMode].ContainsKey(FieldType.LINE_THICKNESS))
                {
                    try
                    {
                        var width = (int)fieldValues[drawingMode][FieldType.LINE_THICKNESS];
                        if (width <= BrushFilterWidthThin)
                        {
                            return CustomCursors.SmallDot;
                        }

                        if (width >= BrushFilterWidthThick)
                        {
                            return CustomCursors.LargeDot;
                        }
                        else
                        {
                            return CustomCursors.MidDot;
                        }
                    }
                    catch
                    {
                    }
                }
            }

            return Cursors.Default;
        }

        /// <summary>
        /// Inserts or overwrites one field value in the store for the current mode after mapping.
        /// It does nothing when no drawing mode is active.
        /// </summary>
        private void UpdateFieldValues(FieldType fieldType, object value)
        {
            if (this.DrawingMode == DrawingModes.None)
            {
                return;
            }

            var sharedMode = this.GetPropertiesSharedMode(this.DrawingMode);
            if (fieldValues.ContainsKey(sharedMode))
            {
                var field = fieldValues[sharedMode];
                if (field.ContainsKey(fieldType))
                {
                    field[fieldType] = value;
                }
                else
                {
                    field.Add(fieldType, value);
                }
            }
            else
            {
                var dic = new Dictionary<FieldType, object>();
                dic.Add(fieldType, value);
                fieldValues.Add(sharedMode, dic);
            }
        }

        /// <summary>
        /// GDIEffectHoly reads Blur's values, EditTools_CutoutColor reads Cutout's, and
        /// EditTools_CutoutCursor reads Cursor's. Every other mode uses its own entry.
        /// </summary>
        private DrawingModes GetPropertiesSharedMode(DrawingModes originalMode)
        {
            if (originalMode == DrawingModes.GDIEffectHoly)
            {
                return DrawingModes.GDIEffectBlur;
            }
            else if (originalMode == DrawingModes.EditTools_CutoutColor)
            {
                return DrawingModes.EditTools_Cutout;
            }
            else if (originalMode == DrawingModes.EditTools_CutoutCursor)
            {
                return DrawingModes.EditTools_Cursor;
            }
            else
            {
                return originalMode;
            }
        }
    }
}
