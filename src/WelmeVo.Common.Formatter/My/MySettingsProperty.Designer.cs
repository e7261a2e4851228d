namespace WelmeVo.Common.Formatter.My
{
    [global::Microsoft.VisualBasic.HideModuleName(), global::System.Diagnostics.DebuggerNonUserCode()]
    internal static class MySettingsProperty
    {
        [global::System.ComponentModel.Design.HelpKeyword("My.Settings")]
        internal static global::WelmeVo.Common.Formatter.My.MySettings Settings
        {
            get
            {
                return global::WelmeVo.Common.Formatter.My.MySettings.Default;
            }
        }
    }
}
