using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Configuration;
using System.Runtime.CompilerServices;

namespace Alrevo
{
    [GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "12.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    internal sealed class MySettings : ApplicationSettingsBase
    {
        private static MySettings defaultInstance;

        public static MySettings Default
        {
            get
            {
                return defaultInstance;
            }
        }

        static MySettings()
        {
            defaultInstance = (MySettings)SettingsBase.Synchronized(new MySettings());
        }
    }
}
