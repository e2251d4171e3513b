/*
 * Application class for the Visual Basic My namespace, built on ConsoleApplicationBase; the
 * constructor only calls the base, and the class is hidden from editor listings.
 */
namespace Analog_Input_float_Scan_N_Sample.My {
    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "8.0.0.0")]
    internal class MyApplication : global::Microsoft.VisualBasic.ApplicationServices.ConsoleApplicationBase {
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public MyApplication() : 
                base() {
        }
    }
}
