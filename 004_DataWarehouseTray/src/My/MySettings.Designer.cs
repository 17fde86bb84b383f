namespace DataWarehouseTray.My {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.5" +
        ".0.0")]
    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
    internal sealed class MySettings : global::System.Configuration.ApplicationSettingsBase {
        
        private static bool addedHandler;
        
        private static MySettings defaultInstance = ((MySettings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new MySettings())));
        
        private static object addedHandlerLockObject = new object();
        
        public MySettings() {
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        private static void AutoSaveSettings(global::System.Object sender, global::System.EventArgs e) {
            if (global::DataWarehouseTray.MyProject.Application.SaveMySettingsOnExit) {
                global::DataWarehouseTray.My.MySettings.Default.Save();
            }
        }
        
        public static MySettings Default {
            get {
                if ((global::DataWarehouseTray.My.MySettings.addedHandler == false)) {
                    lock(global::DataWarehouseTray.My.MySettings.addedHandlerLockObject) {
                        if ((global::DataWarehouseTray.My.MySettings.addedHandler == false)) {
                            global::DataWarehouseTray.MyProject.Application.Shutdown += new global::Microsoft.VisualBasic.ApplicationServices.ShutdownEventHandler(global::DataWarehouseTray.My.MySettings.AutoSaveSettings);
                            global::DataWarehouseTray.My.MySettings.addedHandler = true;
                        }
                    }
                }
                return defaultInstance;
            }
        }
    }
}
