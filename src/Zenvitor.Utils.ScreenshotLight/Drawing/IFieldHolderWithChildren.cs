/*
 * A field holder that can also add and remove child field holders.
 */
namespace Zenvitor.Utils.ScreenshotLight.Drawing {
	internal interface IFieldHolderWithChildren : IFieldHolder {
		void AddChild(IFieldHolder fieldHolder);

		void RemoveChild(IFieldHolder fieldHolder);
	}
}
