// Stand-in for DevExpress WinForms (commercial, not available here), written from this program's callers.
// DevExpress.XtraTab: a TabControl; a page whose PageVisible is False leaves the tabs until shown again.
using System.ComponentModel;
using System.Windows.Forms;

namespace DevExpress.XtraTab
{
    public class XtraTabControl : TabControl, ISupportInitialize
    {
        public XtraTabPage SelectedTabPage { get => SelectedTab as XtraTabPage; set { if (TabPages.Contains(value)) SelectedTab = value; } } // a hidden page is not selected
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class XtraTabPage : TabPage
    {
        bool pageVisible = true;
        TabControl owner;
        int index;
        public bool PageVisible
        {
            get => pageVisible;
            set
            {
                if (pageVisible == value) return;
                pageVisible = value;
                if (!value && Parent is TabControl tc) { owner = tc; index = tc.TabPages.IndexOf(this); tc.TabPages.Remove(this); }
                else if (value && owner != null) owner.TabPages.Insert(System.Math.Min(index, owner.TabPages.Count), this);
            }
        }
    }
}
