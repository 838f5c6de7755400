namespace Zenvitor.Utils.ScreenshotLight.Drawing {
}
