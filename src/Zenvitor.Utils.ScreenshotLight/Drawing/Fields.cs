using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Zenvitor.Utils.ScreenshotLight.Drawing {
	/// <summary>
	/// The name of one setting of an element (line colour, thickness, ...). The instances below
	/// are the only ones, so they compare by reference.
	/// </summary>
	internal class FieldType {
		public static readonly FieldType BLUR_RADIUS = new FieldType("BLUR_RADIUS");
		public static readonly FieldType FILL = new FieldType("FILL");
		public static readonly FieldType FILL_COLOR = new FieldType("FILL_COLOR");
		public static readonly FieldType FONT_BOLD = new FieldType("FONT_BOLD");
		public static readonly FieldType FONT_FAMILY = new FieldType("FONT_FAMILY");
		public static readonly FieldType FONT_ITALIC = new FieldType("FONT_ITALIC");
		public static readonly FieldType FONT_SIZE = new FieldType("FONT_SIZE");
		public static readonly FieldType FONT_UNDERLINE = new FieldType("FONT_UNDERLINE");
		public static readonly FieldType HEADEND_STYLE = new FieldType("HEADEND_STYLE");
		public static readonly FieldType HIGHLIGHT_COLOR = new FieldType("HIGHLIGHT_COLOR");
		public static readonly FieldType LINE_COLOR = new FieldType("LINE_COLOR");
		public static readonly FieldType LINE_STYLE = new FieldType("LINE_STYLE");
		public static readonly FieldType LINE_THICKNESS = new FieldType("LINE_THICKNESS");
		public static readonly FieldType OPACITY = new FieldType("OPACITY");
		public static readonly FieldType PIXEL_SIZE = new FieldType("PIXEL_SIZE");
		public static readonly FieldType SHADOW = new FieldType("SHADOW");
		public static readonly FieldType STEP_INDEX = new FieldType("STEP_INDEX");
		public static readonly FieldType STEP_SHAPE = new FieldType("STEP_SHAPE");

		private FieldType(string name) {
			Name = name;
		}

		public string Name { get; private set; }

		public override string ToString() {
			return Name;
		}
	}

	/// <summary>
	/// One setting's value. Scope is the requesting type's name when the last-used value is kept
	/// per element type, empty when it is shared.
	/// </summary>
	[Serializable]
	internal class Field : INotifyPropertyChanged {
		public object myValue;

		[field: NonSerialized]
		public event PropertyChangedEventHandler PropertyChanged;

		public Field(FieldType fieldType, string scope) {
			FieldType = fieldType;
			Scope = scope;
		}

		public FieldType FieldType { get; private set; }

		public string Scope { get; set; }

		public object Value {
			get { return myValue; }
			set {
				if (!Equals(myValue, value)) {
					myValue = value;
					PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Value"));
				}
			}
		}
	}

	internal class FieldChangedEventArgs : EventArgs {
		public FieldChangedEventArgs(Field field) {
			Field = field;
		}

		public Field Field { get; private set; }
	}

	/// <summary>
	/// Something that holds fields and says when one changes.
	/// </summary>
	internal interface IFieldHolder {
		event FieldChangedEventHandler FieldChanged;
		void AddField(Field field);
		Field GetField(FieldType fieldType);
		List<Field> GetFields();
		bool HasField(FieldType fieldType);
		void SetFieldValue(FieldType fieldType, object value);
	}

	/// <summary>
	/// The field store of elements and filters: changing a field's value raises FieldChanged
	/// with this holder as the sender.
	/// </summary>
	[Serializable]
	internal abstract class AbstractFieldHolder : IFieldHolder {
		private readonly List<Field> fields = new List<Field>();

		[field: NonSerialized]
		public event FieldChangedEventHandler FieldChanged;

		public void AddField(Field field) {
			Field old = GetField(field.FieldType);
			if (old != null) {
				old.PropertyChanged -= OnFieldPropertyChanged;
				fields.Remove(old);
			}
			fields.Add(field);
			field.PropertyChanged += OnFieldPropertyChanged;
		}

		public Field GetField(FieldType fieldType) {
			return fields.Find(f => f.FieldType == fieldType);
		}

		public List<Field> GetFields() {
			return new List<Field>(fields);
		}

		public bool HasField(FieldType fieldType) {
			return GetField(fieldType) != null;
		}

		public bool HasFieldValue(FieldType fieldType) {
			Field field = GetField(fieldType);
			return field != null && field.Value != null;
		}

		public object GetFieldValue(FieldType fieldType) {
			return GetField(fieldType)?.Value;
		}

		public virtual void SetFieldValue(FieldType fieldType, object value) {
			Field field = GetField(fieldType);
			if (field != null) {
				field.Value = value;
			}
		}

		protected virtual void OnFieldChanged(Field field) {
			FieldChanged?.Invoke(this, new FieldChangedEventArgs(field));
		}

		private void OnFieldPropertyChanged(object sender, PropertyChangedEventArgs e) {
			OnFieldChanged((Field)sender);
		}
	}
}
