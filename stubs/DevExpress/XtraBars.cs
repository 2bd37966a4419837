// Stand-in for DevExpress WinForms (commercial, not available here), written from this program's callers.
// DevExpress.XtraBars: bar items that raise ItemClick, their links, sub menus and popup menus.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraBars
{
    public enum BarItemVisibility { Always, Never, OnlyInCustomizing, OnlyInRuntime }
    public enum BarItemLinkAlignment { Default, Left, Right }
    public enum BarStaticItemSize { None, Content, Spring }
    [Flags] public enum BarLinkUserDefines { None = 0, Caption = 1, PaintStyle = 2, Width = 4, KeyTip = 8 }

    public delegate void ItemClickEventHandler(object sender, ItemClickEventArgs e);
    public class ItemClickEventArgs : EventArgs
    {
        public ItemClickEventArgs(BarItem item, BarItemLink link) { Item = item; Link = link; }
        public BarItem Item { get; }
        public BarItemLink Link { get; }
    }

    public class BarItemImageOptions
    {
        public int ImageIndex { get; set; } = -1;
        public int LargeImageIndex { get; set; } = -1;
        public Image Image { get; set; }
        public Image LargeImage { get; set; }
        public DefaultBoolean AllowGlyphSkinning { get; set; }
    }

    public class BarItemAppearances
    {
        public AppearanceObject Normal { get; } = new AppearanceObject();
        public AppearanceObject Hovered { get; } = new AppearanceObject();
        public AppearanceObject Pressed { get; } = new AppearanceObject();
        public AppearanceObject Disabled { get; } = new AppearanceObject();
    }

    public class BarItem : Component
    {
        string caption = "";
        bool enabled = true;
        BarItemVisibility visibility;
        /// <summary>Raised when a shown property changes, so the controls that show the item follow it.</summary>
        internal event EventHandler Changed;
        protected void OnChanged() => Changed?.Invoke(this, EventArgs.Empty);

        public string Caption { get => caption; set { caption = value ?? ""; OnChanged(); } }
        public bool Enabled { get => enabled; set { enabled = value; OnChanged(); } }
        public BarItemVisibility Visibility { get => visibility; set { visibility = value; OnChanged(); } }
        public string Description { get; set; }
        /// <summary>
        /// Hint, SuperTip, the images and ItemAppearance are only stored. The menus built here show
        /// none of them, unlike DevExpress bars, which show hints as tooltips and draw the glyphs.
        /// </summary>
        public string Hint { get; set; }
        public int Id { get; set; }
        public string Name { get; set; }
        public object Tag { get; set; }
        public BarItemImageOptions ImageOptions { get; } = new BarItemImageOptions();
        public int ImageIndex { get => ImageOptions.ImageIndex; set => ImageOptions.ImageIndex = value; }
        public int LargeImageIndex { get => ImageOptions.LargeImageIndex; set => ImageOptions.LargeImageIndex = value; }
        public BarItemLinkAlignment Alignment { get; set; }
        public SuperToolTip SuperTip { get; set; }
        public BarItemAppearances ItemAppearance { get; } = new BarItemAppearances();
        public Ribbon.RibbonItemStyles RibbonStyle { get; set; }

        public event ItemClickEventHandler ItemClick;
        public void PerformClick() => OnClick(null);
        internal protected virtual void OnClick(BarItemLink link)
        {
            if (enabled) ItemClick?.Invoke(this, new ItemClickEventArgs(this, link));
        }
        internal bool IsShown => visibility != BarItemVisibility.Never && visibility != BarItemVisibility.OnlyInCustomizing;
    }

    public class BarButtonItem : BarItem { }

    public class BarStaticItem : BarItem
    {
        public BarStaticItemSize AutoSize { get; set; }
        public StringAlignment TextAlignment { get; set; }
    }

    public class BarEditItem : BarItem
    {
        object editValue;
        public RepositoryItem Edit { get; set; }
        public int EditWidth { get; set; }
        public object EditValue { get => editValue; set { editValue = value; OnChanged(); EditValueChanged?.Invoke(this, EventArgs.Empty); } }
        public event EventHandler EditValueChanged;
    }

    public class LinkPersistInfo
    {
        public LinkPersistInfo(BarItem item) : this(item, false) { }
        public LinkPersistInfo(BarItem item, bool beginGroup) { Item = item; BeginGroup = beginGroup; }
        public LinkPersistInfo(BarLinkUserDefines userDefine, BarItem item, string caption) { UserDefine = userDefine; Item = item; Caption = caption; }
        public BarItem Item { get; set; }
        public bool BeginGroup { get; set; }
        public string Caption { get; set; }
        public BarLinkUserDefines UserDefine { get; set; }
    }

    public class LinksInfo : Collection<LinkPersistInfo>
    {
        public void AddRange(LinkPersistInfo[] infos) { foreach (var i in infos) Add(i); }
    }

    public class BarSubItem : BarItem
    {
        public LinksInfo LinksPersistInfo { get; } = new LinksInfo();
        /// <summary>
        /// ItemLinks is rebuilt from LinksPersistInfo on each read, so a link added to the returned
        /// collection is lost. DevExpress keeps a single link collection for the sub item.
        /// </summary>
        public BarItemLinkCollection ItemLinks
        {
            get
            {
                var links = new BarItemLinkCollection();
                foreach (var i in LinksPersistInfo)
                {
                    var l = links.Add(i.Item);
                    l.BeginGroup = i.BeginGroup;
                    if ((i.UserDefine & BarLinkUserDefines.Caption) != 0) l.UserCaption = i.Caption;
                }
                return links;
            }
        }
    }

    public class BarItemLink
    {
        internal BarItemLink(BarItem item) { Item = item; }
        public BarItem Item { get; }
        public bool BeginGroup { get; set; }
        public string KeyTip { get; set; }
        internal string UserCaption;
        public string Caption => UserCaption ?? Item.Caption;
    }

    public class BarItemLinkCollection : Collection<BarItemLink>
    {
        internal event EventHandler Changed;
        public BarItemLink Add(BarItem item) { var l = new BarItemLink(item); Add(l); return l; }
        public BarItemLink Add(BarItem item, bool beginGroup) { var l = Add(item); l.BeginGroup = beginGroup; return l; }
        public BarItemLink Add(BarItem item, string keyTip) { var l = Add(item); l.KeyTip = keyTip; return l; }
        protected override void InsertItem(int index, BarItemLink item) { base.InsertItem(index, item); Changed?.Invoke(this, EventArgs.Empty); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); Changed?.Invoke(this, EventArgs.Empty); }
        protected override void ClearItems() { base.ClearItems(); Changed?.Invoke(this, EventArgs.Empty); }
    }

    public class BarItems : Collection<BarItem>
    {
        public void AddRange(BarItem[] items) { foreach (var i in items) Add(i); }
    }

    public class PopupMenu : Component, ISupportInitialize
    {
        public PopupMenu() { }
        public PopupMenu(IContainer container) { container?.Add(this); }
        public BarItemLinkCollection ItemLinks { get; } = new BarItemLinkCollection();
        public Ribbon.RibbonControl Ribbon { get; set; }
        public string Name { get; set; }
        /// <summary>
        /// A new WinForms ContextMenuStrip is built from the links as they are at each call, and
        /// the Ribbon property plays no part, unlike the DevExpress popup.
        /// </summary>
        public void ShowPopup(Point screenPoint) => BarMenus.Build(ItemLinks).Show(screenPoint);
        public void BeginInit() { }
        public void EndInit() { }
    }

    /// <summary>Turns bar links into WinForms menus whose entries raise the items' ItemClick.</summary>
    internal static class BarMenus
    {
        public static ContextMenuStrip Build(IEnumerable<BarItemLink> links)
        {
            var menu = new ContextMenuStrip();
            Fill(menu.Items, links);
            return menu;
        }

        public static void Fill(ToolStripItemCollection target, IEnumerable<BarItemLink> links)
        {
            foreach (var link in links)
            {
                if (link.Item == null || !link.Item.IsShown) continue;
                if (link.BeginGroup && target.Count > 0) target.Add(new ToolStripSeparator());
                var mi = new ToolStripMenuItem(link.Caption) { Enabled = link.Item.Enabled };
                if (link.Item is BarSubItem sub) Fill(mi.DropDownItems, sub.ItemLinks);
                else { var l = link; mi.Click += (s, e) => l.Item.OnClick(l); }
                target.Add(mi);
            }
        }
    }
}
