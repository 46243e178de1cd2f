using System;
using System.Diagnostics;
using System.Reflection;
using System.Windows;
using Microsoft.VisualBasic.CompilerServices;
using System.Xaml;
namespace Alrevo
{
    public class Application : System.Windows.Application
    {
        /// <summary>
        /// Application Constructor
        /// </summary>
        public Application() : 
                base()
        {
        }

        internal Microsoft.VisualBasic.ApplicationServices.AssemblyInfo Info
        {
            [DebuggerHidden]
            get
            {
                return new Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Assembly.GetExecutingAssembly());
            }
        }

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        public void InitializeComponent()
        {
            this.StartupUri = new System.Uri("frmUpdate.xaml", System.UriKind.Relative);
        }

        /// <summary>
        /// Application Entry Point.
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [System.STAThreadAttribute()]
        public static void Main()
        {
            Alrevo.Application app = new Alrevo.Application();
            app.InitializeComponent();
            app.Run();
        }
    }
}
