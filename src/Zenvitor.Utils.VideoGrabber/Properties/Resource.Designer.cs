namespace Zenvitor.Utils.VideoGrabber.Properties
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resource
    {
        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resource()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if ((resourceMan == null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Zenvitor.Utils.VideoGrabber.Properties.Resource", typeof(Resource).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        internal static string InjectScriptCCtalk
        {
            get
            {
                return ResourceManager.GetString("InjectScriptCCtalk", resourceCulture);
            }
        }

        internal static string InjectScriptTed
        {
            get
            {
                return ResourceManager.GetString("InjectScriptTed", resourceCulture);
            }
        }

        internal static string InjectScriptVideoGrabber
        {
            get
            {
                return ResourceManager.GetString("InjectScriptVideoGrabber", resourceCulture);
            }
        }

        internal static string InjectScriptVimeo
        {
            get
            {
                return ResourceManager.GetString("InjectScriptVimeo", resourceCulture);
            }
        }

        internal static string InjectScriptYouTube
        {
            get
            {
                return ResourceManager.GetString("InjectScriptYouTube", resourceCulture);
            }
        }
    }
}
