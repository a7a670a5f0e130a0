namespace IxraRo.Data.My {
    using System.CodeDom.Compiler;
    using System.Configuration;

    // The project's settings class behind My.Settings; it holds no settings of its own.
    [GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.0.0.0")]
    internal sealed partial class MySettings : ApplicationSettingsBase {
        private static MySettings defaultInstance = (MySettings)Synchronized(new MySettings());

        public static MySettings Default {
            get {
                return defaultInstance;
            }
        }
    }
}
