namespace IxraRo.Data.My {
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using Microsoft.VisualBasic.ApplicationServices;
    using Microsoft.VisualBasic.CompilerServices;
    using System.Diagnostics;

    [GeneratedCode("MyTemplate", "8.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    class MyApplication : ApplicationBase {
        [DebuggerNonUserCode()]
        public MyApplication() {
        }
    }
}
