namespace MapGUI_UserControl.Properties
{
    /// <summary>
    /// User settings of the mapping control; the expander state of the tab descriptions is kept
    /// between sessions.
    /// </summary>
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
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool IsTabItemExpanderExpanded
        {
            get
            {
                return ((bool)(this["IsTabItemExpanderExpanded"]));
            }
            set
            {
                this["IsTabItemExpanderExpanded"] = value;
            }
        }
    }
}
