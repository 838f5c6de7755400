/*
 * Lazily created singleton binding validator that accepts any value except null.
 */
namespace Zenvitor.Utils.ScreenshotLight.Drawing {
    internal class NotNullValidator : IBindingValidator {
        private static NotNullValidator uniqueInstance = null;

        private NotNullValidator() { }

        public bool Validate(object o) {
            return (o != null);
        }

        public static NotNullValidator GetInstance() {
            if (uniqueInstance == null) {
                uniqueInstance = new NotNullValidator();
            }
            return uniqueInstance;
        }
    }
}
