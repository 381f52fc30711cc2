/*
 * Provides two internal types over the Visual Basic runtime: an application object derived from
 * ApplicationBase and a machine object derived from Devices.Computer. Neither adds members beyond
 * a parameterless constructor that calls its base.
 */
namespace Ralnorix.My
{
    /// <summary>
    /// DebuggerNonUserCode makes the debugger step over this type, and EditorBrowsable Never hides
    /// it from IntelliSense member lists.
    /// </summary>
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "8.0.0.0")]
    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
    internal class MyApplication : global::Microsoft.VisualBasic.ApplicationServices.ApplicationBase
    {
        
        public MyApplication()
            : 
                base()
        {
        }
    }
    
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "8.0.0.0")]
    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
    internal class MyComputer : global::Microsoft.VisualBasic.Devices.Computer
    {
        
        /// <summary>
        /// DebuggerHidden keeps the debugger from stopping inside this constructor.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        [global::System.Diagnostics.DebuggerHiddenAttribute()]
        public MyComputer()
            : 
                base()
        {
        }
    }
}
