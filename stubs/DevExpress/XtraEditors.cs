// Stand-in for DevExpress WinForms (commercial, not available here), written from this program's callers.
// DevExpress.XtraEditors: editors built on the WinForms control of the same kind; each holds its EditValue.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    public enum LabelAutoSizeMode { Default, None, Horizontal, Vertical }
    public enum ImageLocation { Default, TopCenter, TopLeft, TopRight, MiddleCenter, MiddleLeft, MiddleRight, BottomCenter, BottomLeft, BottomRight }
    public enum FormatCondition { None, Equal, NotEqual, Between, NotBetween, Less, Greater, GreaterOrEqual, LessOrEqual, Expression }

    public class FormIconOptions
    {
        readonly Form form;
        internal FormIconOptions(Form form) { this.form = form; }
        public Icon Icon { get => form.Icon; set { if (value != null) form.Icon = value; } }
        public Image Image { get; set; }
    }

    public class XtraForm : Form
    {
        public XtraForm() { IconOptions = new FormIconOptions(this); }
        public FormIconOptions IconOptions { get; }

        /// <summary>Several screens close and dispose themselves from their own handlers while shown as dialogs; Mono's
        /// ShowDialog then fails and leaves the disposed form as the thread's main form, so the dispose waits until the
        /// dialog has ended.</summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                Application.Idle -= DisposeWhenIdle;
                if (Modal) { Application.Idle += DisposeWhenIdle; return; }
            }
            base.Dispose(disposing);
        }

        void DisposeWhenIdle(object sender, EventArgs e) { if (!Modal) Dispose(); }

        /// <summary>Mono validates every field of a form that closes; Windows only the focused one, as leaving it does
        /// (Mono's Validate, which would do that, validates nothing).</summary>
        public override bool ValidateChildren()
        {
            Control c = ActiveControl;
            while (c is ContainerControl cc && cc.ActiveControl != null) c = cc.ActiveControl;
            if (c == null || !c.CausesValidation) return true;
            var e = new CancelEventArgs();
            typeof(Control).GetMethod("OnValidating", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(c, new object[] { e });
            return !e.Cancel;
        }
    }

    public class StyleController : Component { }

    public class LabelControl : Label, ISupportInitialize
    {
        public LabelControl() { AutoSize = true; }
        public AppearanceObject Appearance { get; } = new AppearanceObject();
        /// <summary>
        /// AutoSizeMode is only stored, and the label always sizes to its text. In DevExpress,
        /// LabelAutoSizeMode.None keeps the size that was set.
        /// </summary>
        public new LabelAutoSizeMode AutoSizeMode { get; set; }
        public object StyleController { get; set; }
        public void BeginInit() { }
        /// <summary>
        /// Only Font and ForeColor are taken from Appearance, each only when its Use flag is set,
        /// and only here or when the parent changes. A later Appearance change does not show, and
        /// BackColor and TextOptions are never applied, while DevExpress repaints on each change.
        /// </summary>
        public void EndInit() { if (Appearance.Options.UseFont && Appearance.Font != null) Font = Appearance.Font; if (Appearance.Options.UseForeColor) ForeColor = Appearance.ForeColor; }
        protected override void OnParentChanged(EventArgs e) { base.OnParentChanged(e); EndInit(); }
    }

    public class SimpleButton : Button, ISupportInitialize
    {
        /// <summary>
        /// Appearance, ButtonStyle and ImageLocation are only stored; the button draws as a plain
        /// WinForms Button, unlike DevExpress, which paints with them.
        /// </summary>
        public AppearanceObject Appearance { get; } = new AppearanceObject();
        public BorderStyles ButtonStyle { get; set; }
        public new object ImageList { get; set; }
        public ImageLocation ImageLocation { get; set; }
        public object StyleController { get; set; }
        public SuperToolTip SuperTip { get; set; }
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class GroupControl : GroupBox, ISupportInitialize
    {
        public AppearanceObject AppearanceCaption { get; } = new AppearanceObject();
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class PanelControl : Panel, ISupportInitialize
    {
        /// <summary>
        /// This property hides Panel.BorderStyle, so setting it draws no border, unlike DevExpress,
        /// which draws the chosen border style.
        /// </summary>
        public new BorderStyles BorderStyle { get; set; }
        public void BeginInit() { }
        public void EndInit() { }
    }

    /// <summary>Text editor: a TextBox whose EditValue is its text (or the value last set).</summary>
    public class TextEdit : TextBox, ISupportInitialize
    {
        object editValue;
        bool settingText;
        public TextEdit() { Properties = CreateProperties(); }
        internal virtual RepositoryItemTextEdit CreateProperties() => new RepositoryItemTextEdit();
        internal RepositoryItemTextEdit props;
        public RepositoryItemTextEdit Properties
        {
            get => props;
            private set { props = value; props.OwnerChanged = ApplyProperties; }
        }
        internal virtual void ApplyProperties() { ReadOnly = props.ReadOnly; if (props.MaxLength > 0) MaxLength = props.MaxLength; }

        public object EditValue
        {
            get => editValue;
            set { if (Equals(editValue, value)) return; editValue = value; ShowValue(); OnEditValueChanged(); }
        }
        internal void ShowValue() { settingText = true; Text = props.DisplayFormat.Format(editValue); settingText = false; }
        /// <summary>The value the typed text stands for.</summary>
        internal virtual object Parse(string text) => Equals(Convert.ToString(editValue), text) ? editValue : text;
        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            if (settingText) return;
            var v = Parse(Text);
            if (!Equals(editValue, v)) { editValue = v; OnEditValueChanged(); }
        }
        protected virtual void OnEditValueChanged() => EditValueChanged?.Invoke(this, EventArgs.Empty);
        public event EventHandler EditValueChanged;

        public object MenuManager { get; set; }
        public object StyleController { get; set; }
        /// <summary>
        /// SuperTip and ToolTip are stored but no tooltip is ever shown, unlike DevExpress editors,
        /// which show them on hover.
        /// </summary>
        public SuperToolTip SuperTip { get; set; }
        public string ToolTip { get; set; }
        public void BeginInit() { }
        public void EndInit() => ApplyProperties();
    }

    public class MemoEdit : TextEdit
    {
        public MemoEdit() { Multiline = true; ScrollBars = ScrollBars.Vertical; }
    }

    /// <summary>Text editor with buttons at its right (over its right end, in its parent: Mono paints no child of a TextBox);
    /// a click raises ButtonClick.</summary>
    public class ButtonEdit : TextEdit
    {
        readonly FlowLayoutPanel strip = new FlowLayoutPanel { WrapContents = false, Margin = Padding.Empty, Padding = Padding.Empty, Size = Size.Empty };
        public ButtonEdit() { Properties.Buttons.Changed += (s, e) => BuildButtons(); }
        void PlaceStrip()
        {
            if (Parent == null || Parent is TableLayoutPanel) return;
            if (strip.Parent != Parent) Parent.Controls.Add(strip);
            strip.Visible = Visible; strip.Enabled = Enabled;
            // In a flow the buttons follow the box.
            if (Parent is FlowLayoutPanel) { strip.Margin = new Padding(0, Margin.Top + 1, Margin.Right, 0); Parent.Controls.SetChildIndex(strip, Parent.Controls.GetChildIndex(this) + 1); return; }
            strip.Location = new Point(Right - strip.Width - 2, Top + Math.Max(0, (Height - strip.Height) / 2));
            strip.BringToFront();
        }
        protected override void OnParentChanged(EventArgs e) { base.OnParentChanged(e); PlaceStrip(); }
        protected override void OnLocationChanged(EventArgs e) { base.OnLocationChanged(e); PlaceStrip(); }
        protected override void OnSizeChanged(EventArgs e) { base.OnSizeChanged(e); PlaceStrip(); }
        protected override void OnVisibleChanged(EventArgs e) { base.OnVisibleChanged(e); PlaceStrip(); }
        protected override void OnEnabledChanged(EventArgs e) { base.OnEnabledChanged(e); PlaceStrip(); }
        internal override RepositoryItemTextEdit CreateProperties() => new RepositoryItemButtonEdit();
        public new RepositoryItemButtonEdit Properties => (RepositoryItemButtonEdit)props;
        public event ButtonPressedEventHandler ButtonClick;
        public void PerformClick(EditorButton button) => ButtonClick?.Invoke(this, new ButtonPressedEventArgs(button));
        void BuildButtons()
        {
            strip.Controls.Clear();
            foreach (var eb in Properties.Buttons)
            {
                if (!eb.Visible) continue;
                var b = new Button { Text = !string.IsNullOrEmpty(eb.Caption) ? eb.Caption : eb.Kind == ButtonPredefines.Combo ? "▼" : "…", Width = 22, Height = 18, Font = new Font(FontFamily.GenericSansSerif, 6f), Margin = Padding.Empty, Enabled = eb.Enabled, TabStop = false };
                var btn = eb;
                b.Click += (s, e) => PerformClick(btn);
                strip.Controls.Add(b);
            }
            strip.Size = new Size(22 * strip.Controls.Count, 18);
            PlaceStrip();
        }
    }

    /// <summary>Date editor: typed text in the culture's short date, or a day picked in the calendar its button opens;
    /// EditValue is the Date, or Nothing while the box holds no valid date.</summary>
    public class DateEdit : ButtonEdit
    {
        public DateEdit() { ButtonClick += (s, e) => ShowCalendar(); }
        internal override RepositoryItemTextEdit CreateProperties() => new RepositoryItemDateEdit();
        public new RepositoryItemDateEdit Properties => (RepositoryItemDateEdit)props;
        public new object EditValue
        {
            get => base.EditValue;
            set => base.EditValue = value is DBNull || (value is string s && s.Trim().Length == 0) ? null : value == null || value is DateTime ? value : Convert.ToDateTime(value);
        }
        public DateTime DateTime { get => base.EditValue is DateTime d ? d : DateTime.MinValue; set => EditValue = value; }
        internal override object Parse(string text) => DateTime.TryParse(text, out var d) ? (object)d : null;
        protected override void OnHandleCreated(EventArgs e) { if (Properties.Buttons.Count == 0) Properties.Buttons.Add(new EditorButton(ButtonPredefines.Combo)); base.OnHandleCreated(e); }
        protected override void OnLeave(EventArgs e) { base.OnLeave(e); if (EditValue != null) ShowValue(); }
        protected override void OnKeyDown(KeyEventArgs e) { base.OnKeyDown(e); if (e.KeyCode == Keys.F4 || (e.Alt && e.KeyCode == Keys.Down)) ShowCalendar(); }
        /// <summary>A month of days to click (Mono's MonthCalendar draws no days), its arrows and Hoy.</summary>
        void ShowCalendar()
        {
            if (ReadOnly || !Enabled) return;
            var month = EditValue is DateTime d ? new DateTime(d.Year, d.Month, 1) : new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
            var fmt = System.Globalization.DateTimeFormatInfo.CurrentInfo;
            using (var f = new Form { FormBorderStyle = FormBorderStyle.FixedToolWindow, StartPosition = FormStartPosition.Manual, ShowInTaskbar = false, KeyPreview = true, Location = PointToScreen(new Point(0, Height)), ClientSize = new Size(7 * 28, 9 * 20) })
            {
                Func<string, int, int, int, Label> cell = (t, x, y, w) => { var l = new Label { Text = t, Bounds = new Rectangle(x * 28, y * 20, w * 28, 20), TextAlign = ContentAlignment.MiddleCenter }; f.Controls.Add(l); return l; };
                var title = cell("", 1, 0, 5);
                var days = new Label[42];
                Action show = () =>
                {
                    title.Text = month.ToString("MMMM yyyy");
                    var first = month.AddDays(-(((int)month.DayOfWeek - (int)fmt.FirstDayOfWeek + 7) % 7));
                    for (int i = 0; i < 42; i++) { days[i].Tag = first.AddDays(i); days[i].Text = first.AddDays(i).Day.ToString(); days[i].ForeColor = first.AddDays(i).Month == month.Month ? SystemColors.ControlText : SystemColors.GrayText; }
                };
                Action<DateTime> pick = x => { EditValue = x; f.Close(); };
                cell("<", 0, 0, 1).Click += (s, e) => { month = month.AddMonths(-1); show(); };
                cell(">", 6, 0, 1).Click += (s, e) => { month = month.AddMonths(1); show(); };
                for (int i = 0; i < 7; i++) cell(fmt.ShortestDayNames[((int)fmt.FirstDayOfWeek + i) % 7], i, 1, 1);
                for (int i = 0; i < 42; i++) { days[i] = cell("", i % 7, 2 + i / 7, 1); days[i].Click += (s, e) => pick((DateTime)((Label)s).Tag); }
                cell("Hoy: " + DateTime.Today.ToString("d"), 0, 8, 7).Click += (s, e) => pick(DateTime.Today);
                show();
                f.KeyDown += (s, e) => { if (e.KeyCode == Keys.Escape) f.Close(); };
                f.ShowDialog(FindForm());
            }
            Focus();
        }
    }

    /// <summary>Drop-down editor on a ComboBox; Properties.Items are its items. A value set before its items (as a designer
    /// does) is kept and selected when they come; a selected item stays selected when items are added.</summary>
    public class ComboBoxEdit : ComboBox, ISupportInitialize
    {
        object pending;
        public ComboBoxEdit()
        {
            Properties.Items.Changed += (s, e) => { var v = pending ?? SelectedItem; Items.Clear(); foreach (var i in Properties.Items) Items.Add(i); if (v != null) EditValue = v; };
            Properties.OwnerChanged = () => DropDownStyle = Properties.TextEditStyle == TextEditStyles.Standard ? ComboBoxStyle.DropDown : ComboBoxStyle.DropDownList;
        }
        public RepositoryItemComboBox Properties { get; } = new RepositoryItemComboBox();
        public object EditValue
        {
            get => DropDownStyle == ComboBoxStyle.DropDownList ? SelectedItem : (SelectedItem ?? Text);
            set
            {
                int i = value == null ? -1 : Items.IndexOf(value);
                pending = i < 0 ? value : null;
                if (i >= 0 || DropDownStyle == ComboBoxStyle.DropDownList) SelectedIndex = i; else Text = Convert.ToString(value);
            }
        }
        protected override void OnSelectedIndexChanged(EventArgs e) { base.OnSelectedIndexChanged(e); EditValueChanged?.Invoke(this, EventArgs.Empty); }
        public event EventHandler EditValueChanged;
        public object MenuManager { get; set; }
        public object StyleController { get; set; }
        public SuperToolTip SuperTip { get; set; }
        public void BeginInit() { }
        public void EndInit() { }
    }

    /// <summary>Number editor on a NumericUpDown; EditValue is a Decimal.</summary>
    public class SpinEdit : NumericUpDown
    {
        public SpinEdit()
        {
            Minimum = decimal.MinValue; Maximum = decimal.MaxValue; DecimalPlaces = 2; ThousandsSeparator = true;
            Properties.OwnerChanged = () =>
            {
                if (Properties.MinValue != 0 || Properties.MaxValue != 0) { Minimum = Properties.MinValue; Maximum = Properties.MaxValue; }
                DecimalPlaces = Properties.IsFloatValue ? 2 : 0;
                ReadOnly = Properties.ReadOnly; Increment = Properties.Increment;
            };
        }
        public RepositoryItemSpinEdit Properties { get; } = new RepositoryItemSpinEdit();
        public object EditValue
        {
            get => Value;
            // Null or DBNull become 0, so EditValue is never null here. DevExpress keeps a null
            // EditValue and leaves the box empty.
            set => Value = value == null || value is DBNull ? 0m : Math.Max(Minimum, Math.Min(Maximum, Convert.ToDecimal(value)));
        }
        protected override void OnValueChanged(EventArgs e) { base.OnValueChanged(e); EditValueChanged?.Invoke(this, EventArgs.Empty); }
        public event EventHandler EditValueChanged;
        public object MenuManager { get; set; }
        public object StyleController { get; set; }
        public SuperToolTip SuperTip { get; set; }
    }

    /// <summary>Check box; Properties.Caption is its text, EditValue its state.</summary>
    public class CheckEdit : CheckBox, ISupportInitialize
    {
        /// <summary>
        /// ReadOnly disables the box, so it shows grayed. A DevExpress CheckEdit stays
        /// enabled-looking and only refuses to toggle.
        /// </summary>
        public CheckEdit() { Properties.OwnerChanged = () => { Text = Properties.Caption; Enabled = !Properties.ReadOnly; }; }
        public RepositoryItemCheckEdit Properties { get; } = new RepositoryItemCheckEdit();
        public object EditValue { get => Checked; set => Checked = value != null && !(value is DBNull) && Convert.ToBoolean(value); }
        protected override void OnCheckedChanged(EventArgs e) { base.OnCheckedChanged(e); EditValueChanged?.Invoke(this, EventArgs.Empty); }
        public event EventHandler EditValueChanged;
        public object MenuManager { get; set; }
        public object StyleController { get; set; }
        public SuperToolTip SuperTip { get; set; }
        public string ToolTip { get; set; }
        public void BeginInit() { }
        public void EndInit() { }
    }

    /// <summary>Radio buttons for Properties.Items; EditValue is the chosen item's Value.</summary>
    public class RadioGroup : FlowLayoutPanel, ISupportInitialize
    {
        int selected = -1;
        public RadioGroup()
        {
            FlowDirection = FlowDirection.TopDown;
            Properties.Items.Changed += (s, e) => Build();
        }
        public RepositoryItemRadioGroup Properties { get; } = new RepositoryItemRadioGroup();
        void Build()
        {
            Controls.Clear();
            for (int i = 0; i < Properties.Items.Count; i++)
            {
                int n = i;
                var rb = new RadioButton { Text = Properties.Items[i].Description, AutoSize = true, Checked = i == selected };
                rb.CheckedChanged += (s, e) => { if (rb.Checked) SelectedIndex = n; };
                Controls.Add(rb);
            }
        }
        public int SelectedIndex
        {
            get => selected;
            set
            {
                if (selected == value) return;
                selected = value;
                for (int i = 0; i < Controls.Count; i++) ((RadioButton)Controls[i]).Checked = i == value;
                SelectedIndexChanged?.Invoke(this, EventArgs.Empty);
                EditValueChanged?.Invoke(this, EventArgs.Empty);
            }
        }
        public object EditValue
        {
            get => selected >= 0 && selected < Properties.Items.Count ? Properties.Items[selected].Value : null;
            set { for (int i = 0; i < Properties.Items.Count; i++) if (Equals(Properties.Items[i].Value, value)) { SelectedIndex = i; return; } SelectedIndex = -1; }
        }
        public event EventHandler SelectedIndexChanged;
        public event EventHandler EditValueChanged;
        public object MenuManager { get; set; }
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class FormatConditionRuleValue
    {
        public FormatCondition Condition { get; set; }
        public string PredefinedName { get; set; }
        public object Value1 { get; set; }
        public object Value2 { get; set; }
        public AppearanceObject Appearance { get; } = new AppearanceObject();
    }

    public class XtraInputBoxArgs
    {
        public string Caption { get; set; }
        public string Prompt { get; set; }
        public object DefaultResponse { get; set; }
        public Control Editor { get; set; }
    }

    /// <summary>A small dialog with the prompt and the editor; returns the editor's value, or Nothing when cancelled.</summary>
    public static class XtraInputBox
    {
        public static object Show(XtraInputBoxArgs args)
        {
            using (var f = new Form { Text = args.Caption, FormBorderStyle = FormBorderStyle.FixedDialog, StartPosition = FormStartPosition.CenterParent, MinimizeBox = false, MaximizeBox = false, ClientSize = new Size(320, 110) })
            {
                var editor = args.Editor ?? new TextEdit();
                f.Controls.Add(new Label { Text = args.Prompt, Location = new Point(10, 10), AutoSize = true });
                editor.Location = new Point(10, 35); editor.Width = 300;
                f.Controls.Add(editor);
                if (args.DefaultResponse != null) SetValue(editor, args.DefaultResponse);
                // The button captions are fixed here, while DevExpress takes them from its
                // localization.
                var ok = new Button { Text = "Aceptar", DialogResult = DialogResult.OK, Location = new Point(150, 75) };
                var cancel = new Button { Text = "Cancelar", DialogResult = DialogResult.Cancel, Location = new Point(235, 75) };
                f.Controls.Add(ok); f.Controls.Add(cancel);
                f.AcceptButton = ok; f.CancelButton = cancel;
                if (f.ShowDialog() != DialogResult.OK) return null;
                f.Controls.Remove(editor);
                return GetValue(editor);
            }
        }
        static object GetValue(Control c) => c is DateEdit d ? d.EditValue : c is TextEdit t ? t.EditValue : c is SpinEdit s ? s.EditValue : c is CheckEdit k ? k.EditValue : c is ComboBoxEdit cb ? cb.EditValue : c.Text;
        static void SetValue(Control c, object v)
        {
            if (c is DateEdit d) d.EditValue = v; else if (c is TextEdit t) t.EditValue = v; else if (c is SpinEdit s) s.EditValue = v;
            else if (c is CheckEdit k) k.EditValue = v; else if (c is ComboBoxEdit cb) cb.EditValue = v; else c.Text = Convert.ToString(v);
        }
    }
}

namespace DevExpress.XtraEditors.Controls
{
    public enum BorderStyles { Default, NoBorder, Simple, Flat, HotFlat, UltraFlat, Style3D, Office2003 }
    public enum ButtonPredefines { Glyph, Close, Right, Left, Up, Down, Ellipsis, Combo, SpinUp, SpinDown, OK, Delete, Plus, Minus, Redo, Undo, Search, Clear }
    public enum TextEditStyles { Standard, DisableTextEditor, HideTextEditor }
    public enum CheckStyles { Standard, Radio, UserDefined, Style1, Style2, Style3, Style4, Style5, Style6, Style7, Style8, Style9, Style10, Style11, Style12, Style13, Style14, Style15, Style16 }

    public class EditorButtonImageOptions
    {
        public Image Image { get; set; }
        public int ImageIndex { get; set; } = -1;
    }

    public class EditorButton
    {
        public EditorButton() { }
        public EditorButton(ButtonPredefines kind) { Kind = kind; }
        /// <summary>
        /// The four appearance arguments and toolTipAnchor are dropped. Width, IsLeft, the image,
        /// the shortcut and the tooltips are kept, but ButtonEdit ignores them: every button is 22
        /// by 18 at the right end and shows its caption or a text glyph, unlike DevExpress.
        /// </summary>
        public EditorButton(ButtonPredefines kind, string caption, int width, bool enabled, bool visible, bool isLeft,
            EditorButtonImageOptions imageOptions, KeyShortcut shortcut, SerializableAppearanceObject appearance,
            SerializableAppearanceObject appearanceHovered, SerializableAppearanceObject appearancePressed,
            SerializableAppearanceObject appearanceDisabled, string toolTip, object tag, SuperToolTip superTip, ToolTipAnchor toolTipAnchor)
        {
            Kind = kind; Caption = caption; Width = width; Enabled = enabled; Visible = visible; IsLeft = isLeft;
            ImageOptions = imageOptions ?? new EditorButtonImageOptions(); Shortcut = shortcut; ToolTip = toolTip; Tag = tag; SuperTip = superTip;
        }
        public ButtonPredefines Kind { get; set; }
        public string Caption { get; set; }
        public int Width { get; set; } = -1;
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
        public bool IsLeft { get; set; }
        public EditorButtonImageOptions ImageOptions { get; set; } = new EditorButtonImageOptions();
        public KeyShortcut Shortcut { get; set; }
        public string ToolTip { get; set; }
        public object Tag { get; set; }
        public SuperToolTip SuperTip { get; set; }
    }

    public class EditorButtonCollection : System.Collections.ObjectModel.Collection<EditorButton>
    {
        internal event EventHandler Changed;
        public void AddRange(EditorButton[] buttons) { foreach (var b in buttons) Add(b); }
        protected override void InsertItem(int index, EditorButton item) { base.InsertItem(index, item); Changed?.Invoke(this, EventArgs.Empty); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); Changed?.Invoke(this, EventArgs.Empty); }
        protected override void ClearItems() { base.ClearItems(); Changed?.Invoke(this, EventArgs.Empty); }
    }

    public delegate void ButtonPressedEventHandler(object sender, ButtonPressedEventArgs e);
    public class ButtonPressedEventArgs : EventArgs
    {
        public ButtonPressedEventArgs(EditorButton button) { Button = button; }
        public EditorButton Button { get; }
    }

    public class ComboBoxItemCollection : System.Collections.ObjectModel.Collection<object>
    {
        internal event EventHandler Changed;
        public void AddRange(object[] items) { foreach (var i in items) Add(i); }
        protected override void InsertItem(int index, object item) { base.InsertItem(index, item); Changed?.Invoke(this, EventArgs.Empty); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); Changed?.Invoke(this, EventArgs.Empty); }
        protected override void ClearItems() { base.ClearItems(); Changed?.Invoke(this, EventArgs.Empty); }
    }

    public class RadioGroupItem
    {
        public RadioGroupItem() { }
        public RadioGroupItem(object value, string description) { Value = value; Description = description; }
        public object Value { get; set; }
        public string Description { get; set; }
    }

    public class RadioGroupItemCollection : System.Collections.ObjectModel.Collection<RadioGroupItem>
    {
        /// <summary>
        /// Only inserting and clearing raise Changed. A removed item keeps its radio button in
        /// RadioGroup until the next insert or clear, unlike DevExpress, which drops it at once.
        /// </summary>
        internal event EventHandler Changed;
        public void AddRange(RadioGroupItem[] items) { foreach (var i in items) Add(i); }
        protected override void InsertItem(int index, RadioGroupItem item) { base.InsertItem(index, item); Changed?.Invoke(this, EventArgs.Empty); }
        protected override void ClearItems() { base.ClearItems(); Changed?.Invoke(this, EventArgs.Empty); }
    }
}

namespace DevExpress.XtraEditors.Mask
{
    public enum MaskType { None, DateTime, DateTimeAdvancingCaret, Numeric, RegEx, Regular, Simple, Custom }
    public class MaskProperties
    {
        public string EditMask { get; set; } = "";
        public MaskType MaskType { get; set; }
        public bool UseMaskAsDisplayFormat { get; set; }
    }
}

namespace DevExpress.XtraEditors.Repository
{
    using DevExpress.XtraEditors.Mask;

    /// <summary>Settings of an editor; the editor that owns them follows a change through OwnerChanged.</summary>
    public class RepositoryItem : Component, ISupportInitialize
    {
        bool readOnly;
        internal Action OwnerChanged;
        protected void Changed() => OwnerChanged?.Invoke();
        public string Name { get; set; }
        public bool ReadOnly { get { return readOnly; } set { readOnly = value; Changed(); } }
        public bool AutoHeight { get; set; } = true;
        /// <summary>
        /// Appearance and AppearanceReadOnly are only stored; no editor here paints with them,
        /// unlike DevExpress.
        /// </summary>
        public AppearanceObject Appearance { get; } = new AppearanceObject();
        public AppearanceObject AppearanceReadOnly { get; } = new AppearanceObject();
        public FormatInfo DisplayFormat { get; } = new FormatInfo();
        public FormatInfo EditFormat { get; } = new FormatInfo();
        /// <summary>
        /// NullText is never shown: a null EditValue leaves the box empty, while DevExpress shows
        /// this text there.
        /// </summary>
        public string NullText { get; set; }
        public void BeginInit() { }
        public void EndInit() => Changed();
    }

    public class RepositoryItemTextEdit : RepositoryItem
    {
        int maxLength;
        /// <summary>
        /// Mask settings are only stored, and no editor here restricts or formats typing by them,
        /// unlike DevExpress, where the mask governs input.
        /// </summary>
        public MaskProperties Mask { get; } = new MaskProperties();
        public int MaxLength { get => maxLength; set { maxLength = value; Changed(); } }
    }

    public class RepositoryItemButtonEdit : RepositoryItemTextEdit
    {
        TextEditStyles style;
        public EditorButtonCollection Buttons { get; } = new EditorButtonCollection();
        /// <summary>
        /// Only ComboBoxEdit reads this property. A ButtonEdit or DateEdit stays typable under
        /// DisableTextEditor or HideTextEditor, unlike DevExpress.
        /// </summary>
        public TextEditStyles TextEditStyle { get => style; set { style = value; Changed(); } }
    }

    public class RepositoryItemDateEdit : RepositoryItemButtonEdit
    {
        public RepositoryItemDateEdit() { DisplayFormat.FormatType = FormatType.DateTime; DisplayFormat.FormatString = "d"; }
        public RepositoryItemButtonEdit VistaTimeProperties { get; } = new RepositoryItemButtonEdit();
        public RepositoryItemButtonEdit CalendarTimeProperties { get; } = new RepositoryItemButtonEdit();
    }

    public class RepositoryItemComboBox : RepositoryItemButtonEdit
    {
        public ComboBoxItemCollection Items { get; } = new ComboBoxItemCollection();
    }

    public class RepositoryItemSpinEdit : RepositoryItemButtonEdit
    {
        decimal min, max, inc = 1;
        bool isFloat = true;
        public decimal MinValue { get => min; set { min = value; Changed(); } }
        public decimal MaxValue { get => max; set { max = value; Changed(); } }
        public decimal Increment { get => inc; set { inc = value; Changed(); } }
        public bool IsFloatValue { get => isFloat; set { isFloat = value; Changed(); } }
    }

    public class RepositoryItemCheckEdit : RepositoryItem
    {
        string caption = "";
        public string Caption { get => caption; set { caption = value; Changed(); } }
        public CheckStyles CheckStyle { get; set; }
        public string DisplayValueChecked { get; set; }
        public string DisplayValueUnchecked { get; set; }
        public string DisplayValueGrayed { get; set; }
        public Image PictureChecked { get; set; }
        public Image PictureUnchecked { get; set; }
        public Image PictureGrayed { get; set; }
    }

    public class RepositoryItemRadioGroup : RepositoryItem
    {
        public RadioGroupItemCollection Items { get; } = new RadioGroupItemCollection();
    }

    public class RepositoryItemProgressBar : RepositoryItem
    {
        public int Minimum { get; set; }
        public int Maximum { get; set; } = 100;
    }

    public class RepositoryItemCollection : System.Collections.ObjectModel.Collection<RepositoryItem>
    {
        public void AddRange(RepositoryItem[] items) { foreach (var i in items) Add(i); }
    }
}
