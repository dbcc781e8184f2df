// Stand-in for the VSTO runtime's ribbon (Microsoft.Office.Tools.Ribbon): ribbons, tabs, groups,
// menus and buttons as the designer code makes them through the factory; the host loads the ribbons
// and clicks their buttons.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Tools.Ribbon
{
    public delegate void RibbonControlEventHandler(object sender, RibbonControlEventArgs e);
    public delegate void RibbonUIEventHandler(object sender, RibbonUIEventArgs e);

    public class RibbonControlEventArgs : EventArgs
    {
        public RibbonControlEventArgs(RibbonControl control)
        {
            Control = control;
        }

        public RibbonControl Control { get; }
    }

    /// <summary>
    /// Carries no data in this stub, while VSTO's RibbonUIEventArgs gives the loaded ribbon's
    /// IRibbonUI through its RibbonUI property.
    /// </summary>
    public class RibbonUIEventArgs : EventArgs
    {
    }

    public interface IRibbonExtension
    {
    }

    /// <summary>Makes the ribbon parts and keeps the ribbons made with it, so a ribbon collection and the host can find them.</summary>
    public sealed class RibbonFactory
    {
        internal List<RibbonBase> Ribbons { get; } = new List<RibbonBase>();

        public RibbonTab CreateRibbonTab() => new RibbonTab();
        public RibbonGroup CreateRibbonGroup() => new RibbonGroup();
        public RibbonButton CreateRibbonButton() => new RibbonButton();
        public RibbonMenu CreateRibbonMenu() => new RibbonMenu();
    }

    public abstract class RibbonComponent : Component
    {
        public string Name { get; set; }

        /// <summary>
        /// SuspendLayout, ResumeLayout and PerformLayout do nothing in this stub, whereas in VSTO
        /// they pause, resume and force the ribbon component's layout logic.
        /// </summary>
        public void SuspendLayout()
        {
        }

        public void ResumeLayout(bool performLayout = true)
        {
        }

        public void PerformLayout()
        {
        }

        internal virtual IEnumerable<RibbonComponent> Children => Enumerable.Empty<RibbonComponent>();
    }

    public abstract class RibbonControl : RibbonComponent
    {
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
        public string Label { get; set; }
        public string ScreenTip { get; set; }
    }

    public class RibbonButton : RibbonControl
    {
        public event RibbonControlEventHandler Click;

        public RibbonControlSize ControlSize { get; set; }
        public Image Image { get; set; }
        public bool ShowImage { get; set; }

        internal void PerformClick() => Click?.Invoke(this, new RibbonControlEventArgs(this));
    }

    public class RibbonMenu : RibbonControl
    {
        public Collection<RibbonControl> Items { get; } = new Collection<RibbonControl>();
        internal override IEnumerable<RibbonComponent> Children => Items;
    }

    public class RibbonGroup : RibbonControl
    {
        public Collection<RibbonControl> Items { get; } = new Collection<RibbonControl>();
        internal override IEnumerable<RibbonComponent> Children => Items;
    }

    public class RibbonTab : RibbonControl
    {
        public Collection<RibbonGroup> Groups { get; } = new Collection<RibbonGroup>();
        internal override IEnumerable<RibbonComponent> Children => Groups;
    }

    public class RibbonBase : RibbonComponent, IRibbonExtension
    {
        public RibbonBase(RibbonFactory factory)
        {
            Factory = factory;
            factory.Ribbons.Add(this);
        }

        public event RibbonUIEventHandler Load;

        public RibbonFactory Factory { get; }
        public string RibbonType { get; set; }
        public Collection<RibbonTab> Tabs { get; } = new Collection<RibbonTab>();
        internal override IEnumerable<RibbonComponent> Children => Tabs;

        internal void OnLoad() => Load?.Invoke(this, new RibbonUIEventArgs());

        /// <summary>Every part of the ribbon, depth first.</summary>
        internal IEnumerable<RibbonComponent> Parts()
        {
            var stack = new Stack<RibbonComponent>(Children.Reverse());
            while (stack.Count > 0)
            {
                var part = stack.Pop();
                yield return part;
                foreach (var child in part.Children.Reverse())
                {
                    stack.Push(child);
                }
            }
        }
    }

    public class RibbonCollectionBase
    {
        private readonly RibbonFactory factory;

        public RibbonCollectionBase(RibbonFactory factory)
        {
            this.factory = factory;
        }

        /// <summary>The loaded ribbon of that type; one is made when none is loaded yet.</summary>
        protected T GetRibbon<T>() where T : RibbonBase => factory.Ribbons.OfType<T>().FirstOrDefault() ?? Activator.CreateInstance<T>();
    }
}
