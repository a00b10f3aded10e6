namespace MMSharePointConnector.Properties {
    
    
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.0.0")]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));
        
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool DefaultItemURLIsEdit {
            get {
                return ((bool)(this["DefaultItemURLIsEdit"]));
            }
            set {
                this["DefaultItemURLIsEdit"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool LogActivityToStandardLog {
            get {
                return ((bool)(this["LogActivityToStandardLog"]));
            }
            set {
                this["LogActivityToStandardLog"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool LogActivityToXmlFile {
            get {
                return ((bool)(this["LogActivityToXmlFile"]));
            }
            set {
                this["LogActivityToXmlFile"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string LogFileDirectory {
            get {
                return ((string)(this["LogFileDirectory"]));
            }
            set {
                this["LogFileDirectory"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool LogVerbose {
            get {
                return ((bool)(this["LogVerbose"]));
            }
            set {
                this["LogVerbose"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool PeriodicRefreshEnabled {
            get {
                return ((bool)(this["PeriodicRefreshEnabled"]));
            }
            set {
                this["PeriodicRefreshEnabled"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1800000")]
        public int PeriodicRefreshInterval {
            get {
                return ((int)(this["PeriodicRefreshInterval"]));
            }
            set {
                this["PeriodicRefreshInterval"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("5000")]
        public int PeriodicRefreshIsBusyInterval {
            get {
                return ((int)(this["PeriodicRefreshIsBusyInterval"]));
            }
            set {
                this["PeriodicRefreshIsBusyInterval"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("60000")]
        public int PeriodicRefreshNotBusyIdleTime {
            get {
                return ((int)(this["PeriodicRefreshNotBusyIdleTime"]));
            }
            set {
                this["PeriodicRefreshNotBusyIdleTime"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("10000")]
        public int PeriodicRefreshWaitingListInterval {
            get {
                return ((int)(this["PeriodicRefreshWaitingListInterval"]));
            }
            set {
                this["PeriodicRefreshWaitingListInterval"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool SaveXmlFileOnEveryUpdate {
            get {
                return ((bool)(this["SaveXmlFileOnEveryUpdate"]));
            }
            set {
                this["SaveXmlFileOnEveryUpdate"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool ShowStandardDocumentLibraries {
            get {
                return ((bool)(this["ShowStandardDocumentLibraries"]));
            }
            set {
                this["ShowStandardDocumentLibraries"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool ShowSyncActivityWindow {
            get {
                return ((bool)(this["ShowSyncActivityWindow"]));
            }
            set {
                this["ShowSyncActivityWindow"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool ShowUpdateOnBrowserClose {
            get {
                return ((bool)(this["ShowUpdateOnBrowserClose"]));
            }
            set {
                this["ShowUpdateOnBrowserClose"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("SiteConnections.xml")]
        public string SiteConnectionsFileName {
            get {
                return ((string)(this["SiteConnectionsFileName"]));
            }
            set {
                this["SiteConnectionsFileName"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string SiteConnectionsFilePath {
            get {
                return ((string)(this["SiteConnectionsFilePath"]));
            }
            set {
                this["SiteConnectionsFilePath"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool UpdateOnBrowserClose {
            get {
                return ((bool)(this["UpdateOnBrowserClose"]));
            }
            set {
                this["UpdateOnBrowserClose"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool UseUtcTime {
            get {
                return ((bool)(this["UseUtcTime"]));
            }
            set {
                this["UseUtcTime"] = value;
            }
        }
    }
}
