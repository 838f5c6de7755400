using System.Windows.Media.Animation;

namespace Zenvitor.LightEditorPro.Pages
{
    public partial class AITextToVoicePage
    {
        // The conversion buttons' animations, kept in the page's resources.
        private Storyboard singleStory1 => (Storyboard)Resources["singleStory1"];
        private Storyboard singleStory2 => (Storyboard)Resources["singleStory2"];
        private Storyboard multiStory3 => (Storyboard)Resources["multiStory3"];
        private Storyboard multiStory6 => (Storyboard)Resources["multiStory6"];
    }
}
