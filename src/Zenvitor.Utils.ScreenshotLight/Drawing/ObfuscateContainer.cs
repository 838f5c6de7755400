/*
 * Blurs an area of the picture using a BlurFilter whose radius follows the BLUR_RADIUS field,
 * which defaults to 6. Initialize, run on construction and after deserialization, does three
 * things. It replaces the filter list with one BlurFilter, subscribes to field changes and applies
 * the current radius. Each radius change reaches the filter through ConfigurePreparedFilters.
 */
using System;
using System.Runtime.Serialization;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	/// <summary>
	/// This container takes care of obfuscation
	/// </summary>
	[Serializable]
	internal class ObfuscateContainer : FilterContainer
	{
		public ObfuscateContainer(Surface parent) : base(parent)
		{
			AddField(GetType(), FieldType.BLUR_RADIUS, 6, true);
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
			Filters.Clear();
			AddFilter(new BlurFilter(this));
			FieldChanged += new FieldChangedEventHandler(ObfuscateContainer_FieldChanged);
			ConfigurePreparedFilters();
		}

		private void ObfuscateContainer_FieldChanged(object sender, FieldChangedEventArgs e)
		{
			if (sender.Equals(this) && e.Field.FieldType == FieldType.BLUR_RADIUS) {
				ConfigurePreparedFilters();
			}
		}

		private void ConfigurePreparedFilters()
		{
			int blurRadius = GetFieldValueAsInt(FieldType.BLUR_RADIUS);
			// When the first filter is a BlurFilter, only its radius is updated. Otherwise every
			// filter is removed and replaced by one new BlurFilter with the radius.
			if (Filters.Count > 0) {
				BlurFilter blurFilter = Filters[0] as BlurFilter;
				if (blurFilter != null) {
					blurFilter.BlurRadius = blurRadius;
					return;
				}
			}

			while(Filters.Count > 0) {
				RemoveFilter(Filters[0]);
			}
			
            BlurFilter filter = new BlurFilter(this);
            filter.BlurRadius = blurRadius;
            AddFilter(filter);
		}
	}
}
