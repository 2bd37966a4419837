// Stand-in for DevExpress WinForms (commercial, not available here), written from this program's callers.
// DevExpress.XtraLayout: the controls keep the places the designer gives them; each item's caption is a label at its left.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;

namespace DevExpress.XtraLayout.Utils
{
    public enum LayoutVisibility { Always, Never, OnlyInCustomization, OnlyInRuntime }
}

namespace DevExpress.XtraLayout
{
    using DevExpress.XtraLayout.Utils;
    public enum TextAlignModeItem { UseParentOptions, AutoSize, CustomSize, AutoSizeInGroups }
    public enum SizeConstraintsType { Default, SupportHorzAlignment, Custom }

    public class OptionsItemText { public int TextToControlDistance { get; set; } = 5; }
    public class OptionsCustomizationForm { public Rectangle? DesignTimeCustomizationFormPositionAndSize { get; set; } }
    public class LayoutOptionsView { public bool UseDefaultDragAndDropRendering { get; set; } }

    public class BaseLayoutItem : Component, ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }
        LayoutVisibility visibility;
        internal Label CaptionLabel;
        public string Name { get; set; }
        public string Text { get; set; } = "";
        public string CustomizationFormText { get; set; }
        public bool TextVisible { get; set; } = true;
        public Point Location { get; set; }
        public Size Size { get; set; }
        /// <summary>
        /// MinSize, MaxSize, TextSize, TextAlignMode and SizeConstraintsType only store values in
        /// this stub, whereas DevExpress uses them to bound item sizes and caption widths.
        /// </summary>
        public Size MinSize { get; set; }
        public Size MaxSize { get; set; }
        public Size TextSize { get; set; }
        public int TextToControlDistance { get; set; } = 5;
        public TextAlignModeItem TextAlignMode { get; set; }
        public SizeConstraintsType SizeConstraintsType { get; set; }
        public bool AllowHotTrack { get; set; } = true;
        public AppearanceObject AppearanceItemCaption { get; } = new AppearanceObject();
        public LayoutVisibility Visibility { get => visibility; set { visibility = value; ApplyVisibility(); } }
        internal bool Shown => visibility != LayoutVisibility.Never && visibility != LayoutVisibility.OnlyInCustomization;
        internal virtual void ApplyVisibility() { if (CaptionLabel != null) CaptionLabel.Visible = Shown; }
    }

    public class LayoutControlItem : BaseLayoutItem
    {
        Control control;
        public LayoutControlItem() { }
        public LayoutControlItem(LayoutControl layout, Control control) { this.control = control; }
        public Control Control { get => control; set { control = value; ApplyVisibility(); } }
        internal override void ApplyVisibility() { base.ApplyVisibility(); if (control != null && !Shown) control.Visible = false; }
    }

    public class EmptySpaceItem : BaseLayoutItem { }
    public class SimpleSeparator : BaseLayoutItem { }
    public class SimpleLabelItem : BaseLayoutItem { }

    public class LayoutGroupItemCollection : Collection<BaseLayoutItem>
    {
        public void AddRange(BaseLayoutItem[] items) { foreach (var i in items) Add(i); }
    }

    public class LayoutControlGroup : BaseLayoutItem
    {
        public LayoutGroupItemCollection Items { get; } = new LayoutGroupItemCollection();
        public bool EnableIndentsWithoutBorders { get; set; }
        public DefaultBoolean EnableIndentsWithoutBordersValue { get; set; }
        public bool GroupBordersVisible { get; set; } = true;
        public OptionsItemText OptionsItemText { get; } = new OptionsItemText();
    }

    /// <summary>
    /// The DevExpress LayoutControl positions and sizes every control from the item tree under
    /// Root, but in this stub the controls keep their designer bounds and the only thing added is a
    /// caption label for each item, once, when the handle is created.
    /// </summary>
    public class LayoutControl : Panel, ISupportInitialize
    {
        public LayoutControl() { AutoScroll = true; }
        public LayoutControlGroup Root { get; set; } = new LayoutControlGroup();
        public OptionsCustomizationForm OptionsCustomizationForm { get; } = new OptionsCustomizationForm();
        public LayoutOptionsView OptionsView { get; } = new LayoutOptionsView();
        public void BeginInit() { }
        public void EndInit() { }
        protected override void OnHandleCreated(EventArgs e) { base.OnHandleCreated(e); AddCaptions(Root); }

        /// <summary>Puts each visible item's caption as a label left of its control, or over the item when it has none.</summary>
        void AddCaptions(LayoutControlGroup group)
        {
            if (group == null) return;
            foreach (var item in group.Items)
            {
                // Nested groups get neither border nor caption in this stub, whereas DevExpress
                // draws a captioned border around a group whose GroupBordersVisible is true.
                if (item is LayoutControlGroup g) { AddCaptions(g); continue; }
                if (item.CaptionLabel != null || !item.TextVisible || string.IsNullOrEmpty(item.Text) || item is EmptySpaceItem || item is SimpleSeparator) continue;
                var ctl = (item as LayoutControlItem)?.Control;
                if (ctl != null && ctl.Parent != this) continue;
                var lbl = new Label { Text = item.Text, AutoSize = true, Visible = item.Shown };
                if (item.AppearanceItemCaption.Options.UseFont && item.AppearanceItemCaption.Font != null) lbl.Font = item.AppearanceItemCaption.Font;
                if (item.AppearanceItemCaption.Options.UseForeColor) lbl.ForeColor = item.AppearanceItemCaption.ForeColor;
                Controls.Add(lbl);
                lbl.Location = ctl == null ? new Point(item.Location.X + 2, item.Location.Y + 2)
                    : new Point(Math.Max(0, ctl.Left - lbl.PreferredWidth - item.TextToControlDistance), ctl.Top + 3);
                item.CaptionLabel = lbl;
            }
        }
    }
}

namespace DevExpress.XtraDataLayout
{
    public class DataLayoutControl : XtraLayout.LayoutControl { }
}
