/*
 * Holds one shared MyApplication instance and exposes the default settings object through static
 * properties. Database reads Application.Info.DirectoryPath from here to locate its SQLite file.
 */
namespace Rin.My
{
    [global::Microsoft.VisualBasic.HideModuleNameAttribute(),
     global::System.Diagnostics.DebuggerNonUserCodeAttribute(),
     global::Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
    internal sealed class MyProject
    {
        /// <summary>
        /// Built once when the type is first used, so every read of Application returns this same
        /// instance.
        /// </summary>
        private static readonly global::Rin.My.MyApplication m_Application = new global::Rin.My.MyApplication();

        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Application")]
        internal static global::Rin.My.MyApplication Application
        {
            get
            {
                return m_Application;
            }
        }
    }

    [global::Microsoft.VisualBasic.HideModuleNameAttribute(),
     global::System.Diagnostics.DebuggerNonUserCodeAttribute(),
     global::Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
    internal sealed class MySettingsProperty
    {

        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")]
        internal static global::Rin.My.MySettings Settings
        {
            get
            {
                // Returns MySettings.Default directly, so all callers share that single settings
                // object.
                return global::Rin.My.MySettings.Default;
            }
        }
    }
}
