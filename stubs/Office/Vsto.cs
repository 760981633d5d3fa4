// Stand-in for the VSTO runtime types (Microsoft.Office.Tools, .Excel, .Ribbon and
// Microsoft.VisualStudio.Tools.Applications.Runtime) that part 003's ThisWorkbook derives from and
// calls. The host program does the runtime's part: it makes the workbook and calls EntryPoint.
using System;

namespace Microsoft.VisualStudio.Tools.Applications.Runtime
{
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class StartupObjectAttribute : Attribute
    {
        public StartupObjectAttribute(int index) { }
    }
}

namespace Microsoft.Office.Tools
{
    /// <summary>What the runtime calls on a customization, in this order, and OnShutdown at close.</summary>
    public interface EntryPoint
    {
        void Initialize();
        void InitializeDataBindings();
        void FinishInitialization();
        void OnShutdown();
    }

    public interface IHostItemProvider
    {
        object GetHostObject(Type primaryType, string primaryCookie);
    }

    public interface ICachedDataProvider
    {
        bool IsCacheInitialized { get; }
        void FillCachedData(object hostItem);
        void StartCaching(object hostItem, string memberName);
        void StopCaching(object hostItem, string memberName);
        bool IsCached(object hostItem, string memberName);
        bool NeedsFill(object hostItem, string memberName);
    }

    public class ActionsPane : IDisposable
    {
        public void BeginInit() { }
        public void EndInit() { }
        public void Dispose() { }
    }
}

namespace Microsoft.Office.Tools.Ribbon
{
    public interface RibbonFactory { }

    public abstract class RibbonCollectionBase
    {
        protected RibbonCollectionBase(RibbonFactory factory) { }
    }
}

namespace Microsoft.Office.Tools.Excel
{
    public interface Factory
    {
        Microsoft.Office.Tools.ActionsPane CreateActionsPane(IServiceProvider serviceProvider, Microsoft.Office.Tools.IHostItemProvider hostItemProvider,
            string primaryCookie, string identifier, object containerComponent);
        Microsoft.Office.Tools.Ribbon.RibbonFactory GetRibbonFactory();
    }

    public abstract class WorkbookBase : Microsoft.Office.Tools.EntryPoint
    {
        private readonly IServiceProvider _serviceProvider;

        protected WorkbookBase(Factory factory, IServiceProvider serviceProvider, string primaryCookie, string identifier)
        {
            _serviceProvider = serviceProvider;
        }

        public Microsoft.Office.Interop.Excel.Application Application { get; private set; }
        protected Microsoft.Office.Tools.ICachedDataProvider DataHost
        {
            get { return (Microsoft.Office.Tools.ICachedDataProvider)_serviceProvider.GetService(typeof(Microsoft.Office.Tools.ICachedDataProvider)); }
        }

        public event EventHandler Startup;
        public event EventHandler Shutdown;
        public event Microsoft.Office.Interop.Excel.WorkbookEvents_BeforeCloseEventHandler BeforeClose;

        protected virtual void Initialize()
        {
            Application = GetHostItem<Microsoft.Office.Interop.Excel.Application>(typeof(Microsoft.Office.Interop.Excel.Application), "Application");
        }
        protected virtual void InitializeDataBindings() { }
        protected virtual void FinishInitialization() { }
        protected virtual void OnStartup() { Startup?.Invoke(this, EventArgs.Empty); }
        protected virtual void OnShutdown() { Shutdown?.Invoke(this, EventArgs.Empty); }
        public void BeginInit() { }
        public void EndInit() { }

        protected T GetHostItem<T>(Type primaryType, string primaryCookie)
        {
            var provider = (Microsoft.Office.Tools.IHostItemProvider)_serviceProvider.GetService(typeof(Microsoft.Office.Tools.IHostItemProvider));
            return (T)provider.GetHostObject(primaryType, primaryCookie);
        }

        /// <summary>What Excel raises before it closes the workbook; a handler may cancel.</summary>
        public void RaiseBeforeClose(ref bool cancel)
        {
            // Every handler gets the same ref variable, so cancel ends up as the last handler left
            // it, and it comes back unchanged when there is no handler. VSTO's WorkbookBase has no
            // such public method; there Excel raises BeforeClose itself.
            BeforeClose?.Invoke(ref cancel);
        }

        void Microsoft.Office.Tools.EntryPoint.Initialize() { Initialize(); }
        void Microsoft.Office.Tools.EntryPoint.InitializeDataBindings() { InitializeDataBindings(); }
        void Microsoft.Office.Tools.EntryPoint.FinishInitialization() { FinishInitialization(); }
        void Microsoft.Office.Tools.EntryPoint.OnShutdown() { OnShutdown(); }
    }
}
