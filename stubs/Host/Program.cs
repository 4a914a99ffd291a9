// Example host: does what the presentation program does for an add-in, and no more. It creates
// the host's Application (stubs/Office), loads the add-in assembly DP2010.dll, creates its entry
// class through the tools runtime's factory (constructor, Initialize, data bindings, ribbons,
// FinishInitialization, which raises Startup), shows the add-in's ribbon in a window where each
// button raises its Click, and raises the host's events through the host's own operations (new,
// open, save, close, selection, slide show begin / next / end).
// Usage: mono Host.exe [presentation file]
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Office.Tools;
using Microsoft.Office.Tools.Ribbon;
using Microsoft.VisualStudio.Tools.Applications.Runtime;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace Host
{
    /// <summary>What the host hands an add-in on request: its Application object.</summary>
    internal sealed class HostServices : IServiceProvider
    {
        private readonly PowerPoint.Application _app;
        public HostServices(PowerPoint.Application app) { _app = app; }
        public object GetService(Type serviceType) { return serviceType.IsInstanceOfType(_app) ? _app : null; }
    }

    internal static class Program
    {
        internal const string AddInAssembly = "DP2010";

        /// <summary>The add-in's entry class: the AddInBase subclass marked as startup object.</summary>
        internal static Type FindEntryClass(Assembly addIn)
        {
            Type[] types;
            try { types = addIn.GetTypes(); }
            catch (ReflectionTypeLoadException ex) { types = ex.Types.Where(t => t != null).ToArray(); }
            return types.FirstOrDefault(t => typeof(AddInBase).IsAssignableFrom(t) && t.GetCustomAttributes(typeof(StartupObjectAttribute), false).Length > 0);
        }

        /// <summary>Creates and starts the add-in as the host does; returns it with its ribbons.</summary>
        internal static IEntryPoint StartAddIn(PowerPoint.Application app, out IRibbonExtension[] ribbons)
        {
            ribbons = new IRibbonExtension[0];
            Type entry = FindEntryClass(Assembly.Load(AddInAssembly));
            if (entry == null) return null;
            var addIn = (IEntryPoint)Activator.CreateInstance(entry, new Factory(), new HostServices(app));
            addIn.Initialize();
            addIn.InitializeDataBindings();
            ribbons = addIn.CreateRibbonObjects();
            addIn.FinishInitialization();
            foreach (RibbonBase r in ribbons.OfType<RibbonBase>()) r.PerformLoad();
            return addIn;
        }

        [STAThread]
        private static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            var app = new PowerPoint.Application();
            var window = new HostWindow(app);
            try
            {
                IRibbonExtension[] ribbons;
                window.AddIn = StartAddIn(app, out ribbons);
                if (window.AddIn == null) window.Log("The add-in " + AddInAssembly + " has no entry class in this build, so it was not started.");
                else window.Log("Add-in started: " + window.AddIn.GetType().FullName);
                window.ShowRibbons(ribbons);
            }
            catch (Exception ex)
            {
                window.Log("The add-in failed to start: " + (ex.InnerException ?? ex));
            }
            if (args.Length > 0) window.Load += (s, e) => window.OpenPresentation(args[0]);
            Application.Run(window);
        }
    }
}
