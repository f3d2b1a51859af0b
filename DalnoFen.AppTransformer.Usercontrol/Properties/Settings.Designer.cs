namespace DalnoFen.AppTransformer.Usercontrol.Properties
{
    /// <summary>
    /// User settings of the control: whether the tab item expander is open.
    /// </summary>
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
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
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
