//------------------------------------------------------------------------------
// The settings of Scribe (Settings.settings), read through Settings.Default: the user ones are written there
// and kept by Save() in the user's configuration; the application one (LicenseServerUrl) only in the program's
// own configuration file.
//------------------------------------------------------------------------------

namespace ImpressionScribe.Properties
{
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase
    {
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default
        {
            get
            {
                return defaultInstance;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute(",True,True,False,1")]
        public global::ImpressionScribe.PreferenceSettings Preferences
        {
            get
            {
                return ((global::ImpressionScribe.PreferenceSettings)(this["Preferences"]));
            }
            set
            {
                this["Preferences"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string MostRecentlyUsedData
        {
            get
            {
                return ((string)(this["MostRecentlyUsedData"]));
            }
            set
            {
                this["MostRecentlyUsedData"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string SQLConnectionSettings
        {
            get
            {
                return ((string)(this["SQLConnectionSettings"]));
            }
            set
            {
                this["SQLConnectionSettings"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string BrowserSettings
        {
            get
            {
                return ((string)(this["BrowserSettings"]));
            }
            set
            {
                this["BrowserSettings"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string MainWindowPlacement
        {
            get
            {
                return ((string)(this["MainWindowPlacement"]));
            }
            set
            {
                this["MainWindowPlacement"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool ShowWelcomeOnStartup
        {
            get
            {
                return ((bool)(this["ShowWelcomeOnStartup"]));
            }
            set
            {
                this["ShowWelcomeOnStartup"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool GettingStartedProjectSeeded
        {
            get
            {
                return ((bool)(this["GettingStartedProjectSeeded"]));
            }
            set
            {
                this["GettingStartedProjectSeeded"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string LastSelected
        {
            get
            {
                return ((string)(this["LastSelected"]));
            }
            set
            {
                this["LastSelected"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string LastAssetFolder
        {
            get
            {
                return ((string)(this["LastAssetFolder"]));
            }
            set
            {
                this["LastAssetFolder"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string LastLessonExportPath
        {
            get
            {
                return ((string)(this["LastLessonExportPath"]));
            }
            set
            {
                this["LastLessonExportPath"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string LessonImportFolder
        {
            get
            {
                return ((string)(this["LessonImportFolder"]));
            }
            set
            {
                this["LessonImportFolder"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string UserTemplatesFolder
        {
            get
            {
                return ((string)(this["UserTemplatesFolder"]));
            }
            set
            {
                this["UserTemplatesFolder"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string GlossaryRecentFiles
        {
            get
            {
                return ((string)(this["GlossaryRecentFiles"]));
            }
            set
            {
                this["GlossaryRecentFiles"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string AssistantResourceFolder
        {
            get
            {
                return ((string)(this["AssistantResourceFolder"]));
            }
            set
            {
                this["AssistantResourceFolder"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool AI_DiagnosticsLog
        {
            get
            {
                return ((bool)(this["AI_DiagnosticsLog"]));
            }
            set
            {
                this["AI_DiagnosticsLog"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string OpenAI_ImageQuality
        {
            get
            {
                return ((string)(this["OpenAI_ImageQuality"]));
            }
            set
            {
                this["OpenAI_ImageQuality"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string OpenAI_ImageSize
        {
            get
            {
                return ((string)(this["OpenAI_ImageSize"]));
            }
            set
            {
                this["OpenAI_ImageSize"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string OpenAI_ImageStyle
        {
            get
            {
                return ((string)(this["OpenAI_ImageStyle"]));
            }
            set
            {
                this["OpenAI_ImageStyle"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string LessonMedia_Graphics
        {
            get
            {
                return ((string)(this["LessonMedia_Graphics"]));
            }
            set
            {
                this["LessonMedia_Graphics"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string LessonMedia_GraphicsQuality
        {
            get
            {
                return ((string)(this["LessonMedia_GraphicsQuality"]));
            }
            set
            {
                this["LessonMedia_GraphicsQuality"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool LessonMedia_Narration
        {
            get
            {
                return ((bool)(this["LessonMedia_Narration"]));
            }
            set
            {
                this["LessonMedia_Narration"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("20")]
        public int LessonMedia_PolygonPointSpacing
        {
            get
            {
                return ((int)(this["LessonMedia_PolygonPointSpacing"]));
            }
            set
            {
                this["LessonMedia_PolygonPointSpacing"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool LessonMedia_StoryboardAllGraphics
        {
            get
            {
                return ((bool)(this["LessonMedia_StoryboardAllGraphics"]));
            }
            set
            {
                this["LessonMedia_StoryboardAllGraphics"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string LessonMedia_Voice
        {
            get
            {
                return ((string)(this["LessonMedia_Voice"]));
            }
            set
            {
                this["LessonMedia_Voice"] = value;
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("https://store.example/api")]
        public string LicenseServerUrl
        {
            get
            {
                return ((string)(this["LicenseServerUrl"]));
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string OpenAIEndpoint
        {
            get
            {
                return ((string)(this["OpenAIEndpoint"]));
            }
            set
            {
                this["OpenAIEndpoint"] = value;
            }
        }
    }
}
