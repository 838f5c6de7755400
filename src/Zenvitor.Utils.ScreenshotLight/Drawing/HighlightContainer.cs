/*
 * Highlights an area of the picture with a colored highlight filter. The area's color is kept in
 * the HIGHLIGHT_COLOR field, which defaults to yellow. Initialize resets the filter list to a
 * single HighlightFilter, subscribes to field changes and copies the current color into the
 * filter. Later color changes, and clone operations, go through UpdateHightlightColor to keep the
 * filter in step.
 */
using System;
using System.Drawing;
using System.Runtime.Serialization;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	/// <summary>
	/// This container takes care of highlighting
	/// </summary>
	[Serializable]
	internal class HighlightContainer : FilterContainer
	{
		public HighlightContainer()
		{
			Initialize();
		}
		
		public HighlightContainer(Surface parent) : base(parent)
		{
			AddField(GetType(), FieldType.HIGHLIGHT_COLOR, Color.Yellow, true);
			Initialize();
		}
		
		[OnDeserialized]
		private void OnDeserialized (StreamingContext context)
		{
			Initialize();
		}
		
		private void Initialize()
		{
			CanDrawOutsideCanvas = false;
			FieldChanged += new FieldChangedEventHandler(OnHighlightContainerFieldChanged);
			Filters.Clear();
			AddFilter(new HighlightFilter(this));
			UpdateHightlightColor();
		}

		protected void OnHighlightContainerFieldChanged(object sender, FieldChangedEventArgs e)
		{
			// Reacts only to this container's own color field, ignoring events raised for other
			// objects.
			if (sender.Equals(this) && e.Field.FieldType == FieldType.HIGHLIGHT_COLOR) {
				UpdateHightlightColor();
			}
		}

		private void UpdateHightlightColor()
		{
			Color color = GetFieldValueAsColor(FieldType.HIGHLIGHT_COLOR);
			// An empty color leaves the filters' current color untouched.
			if (color != Color.Empty)
			{
				foreach(IFilter filter in Filters) {
					HighlightFilter hlFilter = filter as HighlightFilter;
					if (hlFilter != null) hlFilter.HightlightColor = color;
				}
			}
		}
		
		public override void CloneData(object srcObj)
		{
			// Base copies the field data first, so the color pushed to the filter afterwards is
			// the copied one.
			base.CloneData(srcObj);
			UpdateHightlightColor();
		}
	}
}
