// Stand-in for DevExpress WinForms (commercial, not available here), written from this program's callers.
// DevExpress.XtraBars.Ribbon: the ribbon is shown as a TabControl of pages, each with one box of buttons per group.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraBars.Ribbon
{
    /// <summary>
    /// Imitates the DevExpress ribbon with WinForms controls: each visible page becomes a tab, each
    /// visible group a GroupBox of fixed 96×58 buttons, and header links and the application menu
    /// go in a ToolStrip above the tabs, unlike the real ribbon, which draws its own items. Edits
    /// to pages, groups and their link collections reach RibbonControl.RequestRebuild, which
    /// rebuilds all controls at once, but only after the handle exists and outside
    /// BeginInit/EndInit. Each rebuild first detaches the item Changed handlers attached by the
    /// previous one.
    /// </summary>
    [Flags] public enum RibbonItemStyles { Default = 0, Large = 1, SmallWithText = 2, SmallWithoutText = 4, All = 7 }
    public enum RibbonControlStyle { Default, Office2007, Office2010, Office2013, MacOffice, TabletOffice, Office2019 }

    public class RibbonPageGroup : Component
    {
        string text = "";
        bool visible = true;
        internal RibbonPage Page;
        public RibbonPageGroup() { ItemLinks.Changed += (s, e) => Changed(); }
        public RibbonPageGroup(string text) : this() { this.text = text; }
        public BarItemLinkCollection ItemLinks { get; } = new BarItemLinkCollection();
        public string Text { get => text; set { text = value; Changed(); } }
        public bool Visible { get => visible; set { visible = value; Changed(); } }
        public string Name { get; set; }
        public bool ShowCaptionButton { get; set; } = true;
        public object Tag { get; set; }
        void Changed() => Page?.Changed();
    }

    public class RibbonPageGroupCollection : Collection<RibbonPageGroup>
    {
        readonly RibbonPage owner;
        internal RibbonPageGroupCollection(RibbonPage owner) { this.owner = owner; }
        public void AddRange(RibbonPageGroup[] groups) { foreach (var g in groups) Add(g); }
        protected override void InsertItem(int index, RibbonPageGroup item) { item.Page = owner; base.InsertItem(index, item); owner.Changed(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); owner.Changed(); }
    }

    public class RibbonPage : Component
    {
        string text = "";
        bool visible = true;
        internal RibbonControl Ribbon;
        public RibbonPage() { Groups = new RibbonPageGroupCollection(this); }
        public RibbonPage(string text) : this() { this.text = text; }
        public RibbonPageGroupCollection Groups { get; }
        public string Text { get => text; set { text = value; Changed(); } }
        public bool Visible { get => visible; set { visible = value; Changed(); } }
        public string Name { get; set; }
        public object Tag { get; set; }
        internal void Changed() => Ribbon?.RequestRebuild();
    }

    public class RibbonPageCollection : Collection<RibbonPage>
    {
        readonly RibbonControl owner;
        internal RibbonPageCollection(RibbonControl owner) { this.owner = owner; }
        public void AddRange(RibbonPage[] pages) { foreach (var p in pages) Add(p); }
        protected override void InsertItem(int index, RibbonPage item) { item.Ribbon = owner; base.InsertItem(index, item); owner.RequestRebuild(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); owner.RequestRebuild(); }
    }

    public class RibbonQuickAccessToolbar
    {
        public bool ShowCustomizeItem { get; set; } = true;
        public BarItemLinkCollection ItemLinks { get; } = new BarItemLinkCollection();
    }

    public class RibbonControl : Control, ISupportInitialize
    {
        readonly TabControl tabs = new TabControl { Dock = DockStyle.Fill };
        readonly ToolStrip header = new ToolStrip { Dock = DockStyle.Top, GripStyle = ToolStripGripStyle.Hidden };
        readonly List<Action> unhook = new List<Action>();
        int initCount;

        public RibbonControl()
        {
            Pages = new RibbonPageCollection(this);
            PageHeaderItemLinks.Changed += (s, e) => RequestRebuild();
            Dock = DockStyle.Top;
            Height = 140;
            Controls.Add(tabs);
            Controls.Add(header);
        }

        public BarItems Items { get; } = new BarItems();
        public RibbonPageCollection Pages { get; }
        public RepositoryItemCollection RepositoryItems { get; } = new RepositoryItemCollection();
        public BarButtonItem ExpandCollapseItem { get; } = new BarButtonItem();
        public BarItemLinkCollection PageHeaderItemLinks { get; } = new BarItemLinkCollection();
        public RibbonQuickAccessToolbar Toolbar { get; } = new RibbonQuickAccessToolbar();
        public RibbonStatusBar StatusBar { get; set; }
        public BarEditItem SearchEditItem { get; } = new BarEditItem();
        public BarItemImageOptions ApplicationButtonImageOptions { get; } = new BarItemImageOptions();
        public Bitmap ApplicationIcon { get; set; }
        public object Images { get; set; }
        public object LargeImages { get; set; }
        public int MaxItemId { get; set; }
        /// <summary>
        /// Only stored here: Rebuild reads neither this nor the image, icon and item-id properties,
        /// whereas in DevExpress RibbonStyle sets the ribbon's look.
        /// </summary>
        public RibbonControlStyle RibbonStyle { get; set; }
        public DefaultBoolean ShowApplicationButton { get; set; }
        object appMenu;
        public object ApplicationButtonDropDownControl { get => appMenu; set { appMenu = value; RequestRebuild(); } }

        public RibbonPage SelectedPage
        {
            get { var tp = tabs.SelectedTab; return tp?.Tag as RibbonPage; }
            set { foreach (TabPage tp in tabs.TabPages) if (tp.Tag == value) tabs.SelectedTab = tp; }
        }

        public void BeginInit() => initCount++;
        public void EndInit() { if (--initCount <= 0) { initCount = 0; Rebuild(); } }
        protected override void OnHandleCreated(EventArgs e) { base.OnHandleCreated(e); Rebuild(); }

        internal void RequestRebuild() { if (initCount == 0 && IsHandleCreated) Rebuild(); }

        /// <summary>Lays out the pages, groups and item links as tabs, group boxes and buttons.</summary>
        void Rebuild()
        {
            var selected = SelectedPage;
            foreach (var u in unhook) u();
            unhook.Clear();
            tabs.TabPages.Clear();
            header.Items.Clear();
            // In this stub the application menu is a drop-down button in the header strip;
            // DevExpress opens it from the ribbon's application button instead.
            if (appMenu is PopupMenu pm)
            {
                var dd = new ToolStripDropDownButton("Menú");
                BarMenus.Fill(dd.DropDownItems, pm.ItemLinks);
                header.Items.Add(dd);
            }
            foreach (var link in PageHeaderItemLinks)
            {
                if (link.Item == null || !link.Item.IsShown) continue;
                var b = new ToolStripButton(link.Caption) { Alignment = ToolStripItemAlignment.Right, Enabled = link.Item.Enabled };
                var l = link;
                b.Click += (s, e) => l.Item.OnClick(l);
                header.Items.Add(b);
            }
            header.Visible = header.Items.Count > 0;
            foreach (var page in Pages)
            {
                if (!page.Visible) continue;
                var tp = new TabPage(page.Text) { Tag = page };
                var flow = new FlowLayoutPanel { Dock = DockStyle.Fill, WrapContents = false, AutoScroll = true };
                foreach (var group in page.Groups)
                {
                    if (!group.Visible) continue;
                    var box = new GroupBox { Text = group.Text, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, Padding = new Padding(2) };
                    // Not docked: the box grows to the inner panel's preferred size, so every item shows.
                    var inner = new FlowLayoutPanel { AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, WrapContents = false, Margin = Padding.Empty };
                    foreach (var link in group.ItemLinks) AddLink(inner.Controls, link);
                    inner.Location = box.DisplayRectangle.Location;
                    box.Controls.Add(inner);
                    flow.Controls.Add(box);
                }
                tp.Controls.Add(flow);
                tabs.TabPages.Add(tp);
            }
            if (selected != null) SelectedPage = selected;
        }

        void AddLink(Control.ControlCollection target, BarItemLink link)
        {
            var item = link.Item;
            if (item == null) return;
            var b = new Button { Size = new Size(96, 58), Margin = new Padding(1) };
            EventHandler update = (s, e) => { b.Text = link.Caption; b.Enabled = item.Enabled; b.Visible = item.IsShown; };
            update(null, null);
            item.Changed += update;
            unhook.Add(() => item.Changed -= update);
            if (item is BarSubItem sub)
                b.Click += (s, e) => BarMenus.Build(sub.ItemLinks).Show(b, new Point(0, b.Height));
            else
                b.Click += (s, e) => item.OnClick(link);
            target.Add(b);
        }
    }

    /// <summary>The ribbon's status bar: static items are labels, an edit item with a progress bar is a progress bar.</summary>
    public class RibbonStatusBar : StatusStrip, ISupportInitialize
    {
        readonly List<Action> unhook = new List<Action>();
        public RibbonStatusBar() { ItemLinks.Changed += (s, e) => Rebuild(); }
        public BarItemLinkCollection ItemLinks { get; } = new BarItemLinkCollection();
        public RibbonControl Ribbon { get; set; }
        public void BeginInit() { }
        public void EndInit() { }

        void Rebuild()
        {
            foreach (var u in unhook) u();
            unhook.Clear();
            Items.Clear();
            foreach (var link in ItemLinks)
            {
                var item = link.Item;
                if (item == null) continue;
                ToolStripItem ti;
                EventHandler update;
                if (item is BarEditItem ed && ed.Edit is RepositoryItemProgressBar pbItem)
                {
                    var pb = new ToolStripProgressBar();
                    ti = pb;
                    update = (s, e) =>
                    {
                        pb.Minimum = pbItem.Minimum; pb.Maximum = pbItem.Maximum;
                        int v = ed.EditValue == null || ed.EditValue is DBNull ? 0 : Convert.ToInt32(ed.EditValue);
                        pb.Value = Math.Max(pb.Minimum, Math.Min(pb.Maximum, v));
                    };
                }
                else
                {
                    var lbl = new ToolStripStatusLabel { Spring = item is BarStaticItem st && st.AutoSize == BarStaticItemSize.Spring, TextAlign = ContentAlignment.MiddleLeft };
                    if (!(item is BarStaticItem)) { var l = link; lbl.IsLink = true; lbl.Click += (s, e) => item.OnClick(l); }
                    ti = lbl;
                    update = (s, e) => lbl.Text = link.Caption;
                }
                if (item.Alignment == BarItemLinkAlignment.Right) ti.Alignment = ToolStripItemAlignment.Right;
                EventHandler all = (s, e) => { update(s, e); ti.Enabled = item.Enabled; ti.Visible = item.IsShown; };
                all(null, null);
                item.Changed += all;
                unhook.Add(() => item.Changed -= all);
                Items.Add(ti);
            }
        }
    }

    public class ApplicationMenu : PopupMenu
    {
        public ApplicationMenu() { }
        public ApplicationMenu(IContainer container) : base(container) { }
    }

    public class RibbonForm : XtraEditors.XtraForm
    {
        public RibbonControl Ribbon { get; set; }
        public RibbonStatusBar StatusBar { get; set; }
    }
}
