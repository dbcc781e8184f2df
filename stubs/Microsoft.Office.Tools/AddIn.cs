// Stand-in for the VSTO runtime (Microsoft.Office.Tools and Microsoft.Office.Tools.Excel): the
// add-in base class, its factory and the task-pane and smart-tag collections of the generated code.
using System;
using System.ComponentModel;
using Microsoft.Office.Tools.Ribbon;
using Microsoft.VisualStudio.Tools.Applications.Runtime;

namespace Microsoft.Office.Tools
{
    public interface Factory
    {
        RibbonFactory GetRibbonFactory();
    }

    /// <summary>Base of an add-in's ThisAddIn: the host runs Initialize and InitializeDataBindings, loads the ribbons, runs FinishInitialization (which raises Startup), and OnShutdown at the end.</summary>
    public abstract class AddInBase : Component, ISupportInitialize
    {
        private readonly Factory factory;

        protected AddInBase(Factory factory, IServiceProvider serviceProvider, string primaryCookie, string identifier)
        {
            this.factory = factory;
        }

        public event EventHandler Startup;
        public event EventHandler Shutdown;

        public CachedDataHost DataHost { get; } = new CachedDataHost();

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        /// <summary>The host's object of that type: the Excel application for "Application".</summary>
        protected T GetHostItem<T>(Type type, string cookie) => (T)(factory as Excel.ApplicationFactory)?.HostApplication;

        protected virtual void Initialize()
        {
        }

        protected virtual void InitializeDataBindings()
        {
        }

        protected virtual void FinishInitialization()
        {
        }

        protected virtual void OnStartup() => Startup?.Invoke(this, EventArgs.Empty);
        protected virtual void OnShutdown() => Shutdown?.Invoke(this, EventArgs.Empty);
        protected virtual object RequestComAddInAutomationService() => null;
        protected virtual IRibbonExtension[] CreateRibbonObjects() => new IRibbonExtension[0];

        internal void RunInitialize()
        {
            Initialize();
            InitializeDataBindings();
        }

        internal void RunFinishInitialization() => FinishInitialization();

        internal void RunShutdown() => OnShutdown();
        internal object AutomationObject() => RequestComAddInAutomationService();
        internal IRibbonExtension[] RibbonObjects() => CreateRibbonObjects();
    }

    /// <summary>
    /// This holds no task panes and only ignores its calls, unlike the VSTO collection, which adds
    /// and removes panes.
    /// </summary>
    public sealed class CustomTaskPaneCollection : ISupportInitialize, IDisposable
    {
        internal CustomTaskPaneCollection()
        {
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        public void Dispose()
        {
        }
    }

    public sealed class SmartTagCollection : ISupportInitialize, IDisposable
    {
        internal SmartTagCollection()
        {
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        public void Dispose()
        {
        }
    }
}

namespace Microsoft.Office.Tools.Excel
{
    /// <summary>Made by the host: hands the add-in the Excel application and one ribbon factory.</summary>
    public sealed class ApplicationFactory : Factory
    {
        private readonly RibbonFactory ribbonFactory = new RibbonFactory();

        internal ApplicationFactory(Interop.Excel.Application application)
        {
            HostApplication = application;
        }

        internal Interop.Excel.Application HostApplication { get; }

        public RibbonFactory GetRibbonFactory() => ribbonFactory;

        public CustomTaskPaneCollection CreateCustomTaskPaneCollection(IServiceProvider serviceProvider, IHostItemProvider hostItemProvider,
            string primaryCookie, string identifier, object containerComponent) => new CustomTaskPaneCollection();

        public SmartTagCollection CreateSmartTagCollection(IServiceProvider serviceProvider, IHostItemProvider hostItemProvider,
            string primaryCookie, string identifier, object containerComponent) => new SmartTagCollection();
    }
}
