/*
 * EvroRixBasePage wraps an EvroRixBaseControl in a separately created KryptonPage, which is
 * exposed through Page, and fills that inner page's text, title, description and unique name from
 * the construction name. Title changes raised by the control rewrite the inner page's Text and
 * TextTitle. Visibility changes of the inner page are pushed into the workspace's ribbon view-tab
 * options, keyed by the page's UniqueName.
 */
using ComponentFactory.Krypton.Navigator;
using System;
using System.Windows.Forms;

namespace EvroRix
{
    /// <summary>
    /// Base for views hosted in a EvroRixBasePage. Setting PageTitle raises
    /// OnPageTitleChangedEvent so the hosting page can retitle itself.
    /// </summary>
    public class EvroRixBaseControl : UserControl
    {
        /// <summary>
        /// Starts as an empty string, so PageTitle reads "" until first set.
        /// </summary>
        private string m_pageTitle = "";

        public delegate void PageTitleChangedEventHandler(object sender, string pageTitle);
        public event PageTitleChangedEventHandler OnPageTitleChangedEvent;

        public EvroRixBaseControl()
        {

        }

        public string PageTitle
        {
            get { return m_pageTitle; }
            set
            {
                m_pageTitle = value;

                // Raised on every assignment, even when the new title equals the old one.
                PageTitleChanged();
            }
        }

        private void PageTitleChanged()
        {
            if (OnPageTitleChangedEvent != null)
                OnPageTitleChangedEvent(this, m_pageTitle);
        }
    }

    public class EvroRixBasePage: KryptonPage
    {
        private KryptonPage m_page;

        public EvroRixBasePage(string name, EvroRixBaseControl control)
        {
            m_page = new KryptonPage();

            m_page.Text = name;
            m_page.TextTitle = name;
            m_page.TextDescription = name;
            // UniqueName keeps the construction name for good; m_page_VisibleChanged matches it
            // against the ribbon options' PageName.
            m_page.UniqueName = name;

            control.Dock = DockStyle.Fill;
            control.OnPageTitleChangedEvent += control_OnPageTitleChangedEvent;

            m_page.Controls.Add(control);

            m_page.VisibleChanged += m_page_VisibleChanged;

            m_page.Validated += m_page_Validated;
        }

        public KryptonPage Page
        {
            get
            {
                return m_page;
            }
        }

        private void control_OnPageTitleChangedEvent(object sender, string pageTitle)
        {
            // TextDescription and UniqueName are not updated, so the ribbon lookup key survives a
            // retitle.
            m_page.Text = pageTitle;
            m_page.TextTitle = pageTitle;
        }

        private void m_page_VisibleChanged(object sender, EventArgs e)
        {
            if (ApplicationSpace.Workspace == null)
                return;

            // Skips the update when the options already refer to this page with a checked state
            // equal to LastVisibleSet.
            if (ApplicationSpace.Workspace.RibbonBarViewTabOptions.PageName == m_page.UniqueName &&
                ApplicationSpace.Workspace.RibbonBarViewTabOptions.IsChecked == m_page.LastVisibleSet)
                return;

            ApplicationSpace.Workspace.RibbonBarViewTabOptions.UpdateVisibility(m_page.UniqueName, m_page.LastVisibleSet);

            ApplicationSpace.Workspace.RibbonBarViewTabOptions = ApplicationSpace.Workspace.RibbonBarViewTabOptions;
        }

        private void m_page_Validated(object sender, EventArgs e)
        {

        }
    }
}
