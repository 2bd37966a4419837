// Stand-in for DevExpress WinForms (commercial, not available here), written from this program's callers.
// DevExpress.XtraWizard: one page shown at a time; Next/Back validate the page (PageValidating) and commit it (PageCommit).
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace DevExpress.XtraWizard
{
    public enum Direction { Forward, Backward }

    public delegate void WizardPageValidatingEventHandler(object sender, WizardPageValidatingEventArgs e);
    public class WizardPageValidatingEventArgs : EventArgs
    {
        public WizardPageValidatingEventArgs(Direction direction) { Direction = direction; }
        public Direction Direction { get; }
        public bool Valid { get; set; } = true;
        public string ErrorText { get; set; }
    }

    public class BaseWizardPage : Panel
    {
        public BaseWizardPage() { Dock = DockStyle.Fill; base.Visible = false; }
        // Whether the page is one of the wizard's steps (Next and Back skip a hidden one); the wizard shows one page at a time.
        public new bool Visible { get; set; } = true;
        public bool AllowBack { get; set; } = true;
        public bool AllowNext { get; set; } = true;
        public bool AllowCancel { get; set; } = true;
        public bool AllowFinish { get; set; } = true;
        public new string Text { get; set; } = "";
        public string DescriptionText { get; set; } = "";
        public event WizardPageValidatingEventHandler PageValidating;
        public event EventHandler PageCommit;
        internal bool Validate(Direction d)
        {
            var e = new WizardPageValidatingEventArgs(d);
            PageValidating?.Invoke(this, e);
            if (!e.Valid && !string.IsNullOrEmpty(e.ErrorText)) MessageBox.Show(FindForm(), e.ErrorText, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            return e.Valid;
        }
        internal void Commit() => PageCommit?.Invoke(this, EventArgs.Empty);
    }

    public class WizardPage : BaseWizardPage { }
    public class WelcomeWizardPage : BaseWizardPage
    {
        public string IntroductionText { get; set; } = "";
        /// <summary>
        /// ProceedText is never shown in this stub, while DevExpress prints it at the foot of
        /// welcome and completion pages.
        /// </summary>
        public string ProceedText { get; set; } = "";
    }
    public class CompletionWizardPage : BaseWizardPage
    {
        public string FinishText { get; set; } = "";
        public string ProceedText { get; set; } = "";
    }

    public class WizardPageCollection : Collection<BaseWizardPage>
    {
        public void AddRange(BaseWizardPage[] pages) { foreach (var p in pages) Add(p); }
    }

    public class WizardControl : Control, ISupportInitialize
    {
        readonly Panel host = new Panel { Dock = DockStyle.Fill };
        readonly Label title = new Label { Dock = DockStyle.Top, Height = 44, Font = new Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), Padding = new Padding(8, 4, 8, 0) };
        readonly FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 36, FlowDirection = FlowDirection.RightToLeft, Padding = new Padding(4) };
        readonly Button back = new Button(), next = new Button(), cancel = new Button();
        int index = -1;

        public WizardControl()
        {
            cancel.Click += (s, e) => Cancel();
            next.Click += (s, e) => Next();
            back.Click += (s, e) => Back();
            buttons.Controls.AddRange(new Control[] { cancel, next, back });
            Controls.Add(host); Controls.Add(buttons); Controls.Add(title);
            ControlAdded += (s, e) => { if (e.Control is BaseWizardPage p) { Controls.Remove(p); host.Controls.Add(p); } };
            UpdateButtons();
        }

        public WizardPageCollection Pages { get; } = new WizardPageCollection();
        public string CancelText { get; set; } = "Cancel";
        public string FinishText { get; set; } = "&Finish";
        public string NextText { get; set; } = "&Next >";
        public string PreviousText { get; set; } = "< &Back";
        public string HelpText { get; set; }
        public Image HeaderImage { get; set; }
        /// <summary>
        /// The images are only stored in this stub, whereas DevExpress draws Image on the welcome
        /// and completion pages and HeaderImage in the header of interior pages.
        /// </summary>
        public Image Image { get; set; }
        public Image TitleImage { get; set; }
        public ImageLayout ImageLayout { get; set; }
        public bool ShowHeaderImage { get; set; }

        public BaseWizardPage SelectedPage { get => index >= 0 && index < Pages.Count ? Pages[index] : null; set => Show(Pages.IndexOf(value)); }
        public event EventHandler SelectedPageChanged;
        public event CancelEventHandler FinishClick;
        public event CancelEventHandler CancelClick;

        public void BeginInit() { }
        public void EndInit() { if (index < 0 && Pages.Count > 0) Show(0); }
        protected override void OnHandleCreated(EventArgs e) { base.OnHandleCreated(e); EndInit(); }

        void Show(int i)
        {
            if (i < 0 || i >= Pages.Count) return;
            foreach (Control p in Pages) p.Visible = false;
            index = i;
            var page = Pages[i];
            ((Control)page).Visible = true;
            ShowTitle();
            UpdateButtons();
            SelectedPageChanged?.Invoke(this, EventArgs.Empty);
        }

        // The form's Load may still change the page texts: they are read again when the wizard is shown.
        protected override void OnVisibleChanged(EventArgs e) { base.OnVisibleChanged(e); if (SelectedPage != null) ShowTitle(); }
        void ShowTitle()
        {
            var page = SelectedPage;
            string body = page is WelcomeWizardPage w ? w.IntroductionText : page is CompletionWizardPage c ? c.FinishText : page.DescriptionText;
            title.Text = page.Text + (string.IsNullOrEmpty(body) ? "" : Environment.NewLine + body);
        }

        void UpdateButtons()
        {
            var page = SelectedPage;
            bool last = Step(1) < 0;
            back.Text = PreviousText; cancel.Text = CancelText; next.Text = last ? FinishText : NextText;
            back.Enabled = Step(-1) >= 0 && (page?.AllowBack ?? true);
            cancel.Enabled = page?.AllowCancel ?? true;
            next.Enabled = page == null || (last ? page.AllowFinish : page.AllowNext);
        }

        void Next()
        {
            var page = SelectedPage;
            if (page == null || !page.Validate(Direction.Forward)) return;
            page.Commit();
            if (Step(1) >= 0) { Show(Step(1)); return; }
            var e = new CancelEventArgs();
            FinishClick?.Invoke(this, e);
            if (!e.Cancel) FindForm()?.Close();
        }

        void Back()
        {
            var page = SelectedPage;
            if (page == null || Step(-1) < 0 || !page.Validate(Direction.Backward)) return;
            Show(Step(-1));
        }

        int Step(int d) { for (int i = index + d; i >= 0 && i < Pages.Count; i += d) if (Pages[i].Visible) return i; return -1; }

        void Cancel()
        {
            var e = new CancelEventArgs();
            CancelClick?.Invoke(this, e);
            if (!e.Cancel) FindForm()?.Close();
        }
    }
}
