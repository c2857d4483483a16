/*
 * Holds one application settings object, created once and wrapped by Synchronized, which callers
 * reach through Default.
 */
namespace CmdMessaging.My
{
    internal sealed partial class MySettings : System.Configuration.ApplicationSettingsBase
    {
        private static MySettings defaultInstance = ((MySettings)(System.Configuration.ApplicationSettingsBase.Synchronized(new MySettings())));

        public static MySettings Default
        {
            get
            {
                // Every call returns the same wrapped instance.
                return defaultInstance;
            }
        }
    }
}
