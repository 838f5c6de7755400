using System;
using System.Runtime.Serialization;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// A filter-container wrapper
    /// </summary>
    [Serializable]
	internal class PixelateContainer : FilterContainer
	{
		
		/// <summary>
		/// Make sure all fields ARE initialized
		/// </summary>
		public PixelateContainer(Surface parent) : base(parent)
		{
			// Pixel size starts at 4 and is the only field; each change to it reaches the filter
			// through PixelateContainer_FieldChanged.
			AddField(GetType(), FieldType.PIXEL_SIZE, 4, true);
			Initialize();
		}
		
		/// <summary>
		/// Make sure all fields are initialized, when the dto is deserialzed
		/// </summary>
		/// <param name="context"></param>
		[OnDeserialized()]
		private void OnDeserialized(StreamingContext context)
		{
			// Runs Initialize again after deserialization, so the flags, the field handler and the
			// filter list are rebuilt.
			Initialize();
		}
		
		/// <summary>
		/// Initialize all settings and filters
		/// </summary>
		private void Initialize()
		{
			CanMove = false; // no moving, as this isn't updated correctly yet
			CanDrawOutsideCanvas = false; // no drawing outside of the canvas, this will otherwise happen with a blur
			CanCopy = false; // no copying, changing or making permanent as it's not a real net object
			CanRotate = false;
			// After this clear, ConfigurePreparedFilters always builds a new PixelizationFilter.
			Filters.Clear();
			
			FieldChanged += new FieldChangedEventHandler(PixelateContainer_FieldChanged);
			ConfigurePreparedFilters();
		}

		/// <summary>
		/// A field in the filter container has changed, update the filter
		/// </summary>
		/// <param name="sender">Should be the PixelateContainer</param>
		/// <param name="e">The changed field</param>
		private void PixelateContainer_FieldChanged(object sender, FieldChangedEventArgs e)
		{
			// Only changes raised by this container are acted on.
			if (sender.Equals(this)) 
			{
				if (e.Field.FieldType == FieldType.PIXEL_SIZE) { 
					ConfigurePreparedFilters();
				}
			}
		}
		
		/// <summary>
		/// This method will synchronize all configuration settings from the rectangle to the pixelization filter.
		/// It will remove all previous filters, and create a new instance.
		/// </summary>
		private void ConfigurePreparedFilters() 
		{
			int pixelSize	= GetFieldValueAsInt(FieldType.PIXEL_SIZE);
			
			// check if we only need to change one setting
			if (Filters.Count > 0) 
			{
				// If the first filter is already a PixelizationFilter, only its size is updated.
				PixelizationFilter ppf = Filters[0] as PixelizationFilter;
				if (ppf != null) 
				{
					ppf.PixelSize = pixelSize;
					return;
				}
			}
			
			// remove old filters
			while (Filters.Count > 0) 
			{
				// Otherwise every filter is removed before a new one is added, so the container
				// never holds more than one.
				RemoveFilter(Filters[0]);
			}
			
			// create new filter
			PixelizationFilter pf = new PixelizationFilter(this);
			pf.PixelSize = pixelSize;
			AddFilter(pf);
		}
	}	
}
