// Stand-in for the VSTO runtime (Microsoft.Office.Tools.*): the add-in base that Office starts and
// stops, the ribbon designer's objects and the collections the generated Globals use. The runtime
// itself ships with Office, which these machines lack; the host examples call Start/Stop and
// raise Load and Click as Office would.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Tools
{
    public abstract class AddInBase : Component
    {
        public event EventHandler Startup;
        public event EventHandler Shutdown;

        // What the runtime does when Office loads the add-in and when Office closes.
        public void Start() => Startup?.Invoke(this, EventArgs.Empty);
        public void Stop() => Shutdown?.Invoke(this, EventArgs.Empty);

        // Office asks the add-in for its XML ribbon (IRibbonExtensibility) through this call.
        public IRibbonExtensibility GetRibbonExtensibility() => CreateRibbonExtensibilityObject();
        protected virtual IRibbonExtensibility CreateRibbonExtensibilityObject() => null;

        // The runtime makes the add-in's designer ribbons through this call.
        public Ribbon.RibbonBase[] GetRibbonObjects() => CreateRibbonObjects();
        protected virtual Ribbon.RibbonBase[] CreateRibbonObjects() => new Ribbon.RibbonBase[0];
    }
}

namespace Microsoft.Office.Tools.Word
{
    public class Factory
    {
        private readonly Ribbon.RibbonFactory moRibbonFactory = new Ribbon.RibbonFactory();
        public Ribbon.RibbonFactory GetRibbonFactory() => moRibbonFactory;
    }
}

namespace Microsoft.Office.Tools.Outlook
{
    public class Factory
    {
        private readonly Ribbon.RibbonFactory moRibbonFactory = new Ribbon.RibbonFactory();
        public Ribbon.RibbonFactory GetRibbonFactory() => moRibbonFactory;
    }

    public interface IFormRegion
    {
    }

    public class FormRegionCollectionBase : ReadOnlyCollection<IFormRegion>
    {
        public FormRegionCollectionBase(IList<IFormRegion> list) : base(list) { }
    }
}

namespace Microsoft.Office.Tools.Ribbon
{
    public delegate void RibbonUIEventHandler(object sender, RibbonUIEventArgs e);
    public delegate void RibbonControlEventHandler(object sender, RibbonControlEventArgs e);

    public class RibbonUIEventArgs : EventArgs { }

    public class RibbonControlEventArgs : EventArgs
    {
        public RibbonControlEventArgs(RibbonControl control) { Control = control; }
        public RibbonControl Control { get; }
    }

    public enum RibbonControlIdType { Custom = 0, Office = 1 }

    public class RibbonControlId
    {
        public RibbonControlIdType ControlIdType { get; set; }
        public string OfficeId { get; set; }
    }

    public class RibbonPosition
    {
        public string OfficeId { get; internal set; }
        public bool After { get; internal set; }
    }

    public class RibbonPositionBuilder
    {
        public RibbonPosition AfterOfficeId(string officeId) => new RibbonPosition { OfficeId = officeId, After = true };
    }

    public abstract class RibbonComponent : Component
    {
        public string Name { get; set; }
        public string Label { get; set; }
        public void SuspendLayout() { }
        public void ResumeLayout(bool performLayout) { }
        public void PerformLayout() { }
    }

    public abstract class RibbonControl : RibbonComponent
    {
    }

    public class RibbonButton : RibbonControl
    {
        public event RibbonControlEventHandler Click;
        public string Description { get; set; }
        public string ScreenTip { get; set; }
        public string SuperTip { get; set; }
        public Image Image { get; set; }
        public bool ShowImage { get; set; }
        public RibbonControlSize ControlSize { get; set; }

        // Office raises Click when the user presses the button.
        public void PerformClick() => Click?.Invoke(this, new RibbonControlEventArgs(this));
    }

    public class RibbonGroup : RibbonControl
    {
        public IList<RibbonControl> Items { get; } = new List<RibbonControl>();
        public RibbonPosition Position { get; set; }
    }

    public class RibbonTab : RibbonComponent
    {
        public RibbonControlId ControlId { get; } = new RibbonControlId();
        public IList<RibbonGroup> Groups { get; } = new List<RibbonGroup>();
    }

    public class RibbonFactory
    {
        // Every ribbon made over this factory, so the ribbon collection can find them.
        internal readonly List<RibbonBase> Ribbons = new List<RibbonBase>();
        public RibbonPositionBuilder RibbonPosition { get; } = new RibbonPositionBuilder();
        public RibbonTab CreateRibbonTab() => new RibbonTab();
        public RibbonGroup CreateRibbonGroup() => new RibbonGroup();
        public RibbonButton CreateRibbonButton() => new RibbonButton();
    }

    public class RibbonBase : Component
    {
        public event RibbonUIEventHandler Load;

        public RibbonBase(RibbonFactory factory)
        {
            Factory = factory;
            factory.Ribbons.Add(this);
        }

        public RibbonFactory Factory { get; }
        public IList<RibbonTab> Tabs { get; } = new List<RibbonTab>();
        public string RibbonType { get; set; }
        public string Name { get; set; }

        // Office raises Load once the ribbon is shown.
        public void PerformLoad() => Load?.Invoke(this, new RibbonUIEventArgs());
    }

    public class RibbonCollectionBase
    {
        private readonly RibbonFactory moFactory;

        public RibbonCollectionBase(RibbonFactory factory) { moFactory = factory; }

        protected T GetRibbon<T>() where T : RibbonBase => moFactory.Ribbons.OfType<T>().FirstOrDefault();

        // One window (explorer or inspector) has the same ribbons here: the host shows one set.
        protected T GetRibbonContextCollection<T>(object context) where T : RibbonCollectionBase => this as T;
    }
}
