namespace UpApp.My {

    /// <summary>
    /// Gives this project the Visual Basic My.Application object that Program reads its folder from.
    /// </summary>
    [global::Microsoft.VisualBasic.HideModuleNameAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "10.0.0.0")]
    internal static class MyProject {

        private static readonly MyApplication m_MyApplication = new MyApplication();

        internal static MyApplication Application {
            get {
                return m_MyApplication;
            }
        }
    }
}
