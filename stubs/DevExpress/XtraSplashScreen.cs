// Stand-in for DevExpress WinForms (commercial, not available here), written from this program's callers.
// DevExpress.XtraSplashScreen and XtraWaitForm: a wait form shown over its parent while work runs.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.XtraWaitForm
{
    /// <summary>Base of the program's wait forms: a caption and a description.</summary>
    public class WaitForm : XtraEditors.XtraForm
    {
        /// <summary>
        /// The wait form in this stub has only two labels, while the DevExpress wait form also
        /// shows an animated progress indicator.
        /// </summary>
        readonly Label caption = new Label { Dock = DockStyle.Top, Height = 24, Font = new Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), Text = "Espere por favor" };
        readonly Label description = new Label { Dock = DockStyle.Fill, Text = "Cargando..." };
        public WaitForm()
        {
            FormBorderStyle = FormBorderStyle.FixedToolWindow; ControlBox = false; ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent; ClientSize = new Size(260, 66); Padding = new Padding(10);
            Controls.Add(description); Controls.Add(caption);
        }
        public virtual void SetCaption(string text) => caption.Text = text;
        public virtual void SetDescription(string text) => description.Text = text;
    }
}

namespace DevExpress.XtraSplashScreen
{
    public class SplashScreenManager : Component
    {
        readonly Form parent;
        readonly Type formType;
        Form form;
        /// <summary>
        /// The fade flags are ignored in this stub, and the wait form runs on the calling thread
        /// with DoEvents pumping messages, whereas DevExpress shows wait forms on a separate
        /// thread.
        /// </summary>
        public SplashScreenManager(Form parentForm, Type waitFormType, bool useFadeIn, bool useFadeOut) { parent = parentForm; formType = waitFormType; }
        public bool IsSplashFormVisible => form != null && !form.IsDisposed && form.Visible;

        public void ShowWaitForm()
        {
            if (IsSplashFormVisible) return;
            form = (Form)Activator.CreateInstance(formType);
            form.StartPosition = FormStartPosition.Manual;
            if (parent != null && parent.Visible)
                form.Location = new Point(parent.Left + (parent.Width - form.Width) / 2, parent.Top + (parent.Height - form.Height) / 2);
            form.Show(parent != null && parent.Visible ? parent : null);
            form.Refresh();
            Application.DoEvents();
        }
        public void CloseWaitForm()
        {
            form?.Close();
            form?.Dispose();
            form = null;
        }
        public void SetWaitFormCaption(string caption) => Update(w => w.SetCaption(caption), caption);
        public void SetWaitFormDescription(string description) => Update(w => w.SetDescription(description), null);
        void Update(Action<XtraWaitForm.WaitForm> set, string title)
        {
            if (!IsSplashFormVisible) return;
            if (form is XtraWaitForm.WaitForm w) set(w); else if (title != null) form.Text = title;
            form.Refresh();
            Application.DoEvents();
        }
    }
}
