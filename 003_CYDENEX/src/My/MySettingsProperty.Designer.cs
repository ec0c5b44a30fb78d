namespace CYDENEX.My
{
    [global::Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute]
    [global::Microsoft.VisualBasic.HideModuleNameAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal static class MySettingsProperty
    {
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")]
        internal static global::CYDENEX.My.MySettings Settings
        {
            get
            {
                return global::CYDENEX.My.MySettings.Default;
            }
        }
    }
}
