using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Configuration;

namespace My
{
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.3.0.0")]
    internal sealed class MySettings : ApplicationSettingsBase
    {
        private static MySettings defaultInstance = ((MySettings)ApplicationSettingsBase.Synchronized(new MySettings()));

        public MySettings()
        {
        }

        public static MySettings Default 
        {
            get
            {
                return defaultInstance;
            }
        }
    }
}
