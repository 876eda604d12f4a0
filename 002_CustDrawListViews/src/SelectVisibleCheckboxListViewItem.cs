using System.Windows.Forms;


namespace CustDrawListViews
{
    //=========================================================================
    //=========================================================================
    public class SelectVisibleCheckboxListViewItem : ListViewItem
    {
        //=====================================================================
        // Construction/Destruction

        //---------------------------------------------------------------------
        /// <summary>
        /// simple constructor
        /// </summary>
        /// <param name="item">
        /// The text of the item that is assigned to the item.
        /// </param>
        //---------------------------------------------------------------------
        public SelectVisibleCheckboxListViewItem(string item) :
                base(item)
        {
        }


        //=====================================================================
        // Properties and support variables.

        //---------------------------------------------------------------------
        /// <summary>
        /// Used internally to dictate whether to display the check box or not.
        /// </summary>
        //---------------------------------------------------------------------
        protected bool m_showCheckbox = true;

        /// <summary>
        /// When false, the list view paints over this item's check box with the window colour.
        /// </summary>
        public bool ShowCheckBox
        {
            get
            {
                return m_showCheckbox;
            }
            set
            {
                m_showCheckbox = value;
            }
        }

        //---------------------------------------------------------------------
        /// <summary>
        /// Used internally to dictate whether to draw the drawn check box enabled or disabled.
        /// </summary>
        //---------------------------------------------------------------------
        protected bool m_checkboxEnabled = true;
        /// <summary>
        /// Only has an effect while ShowCheckBox is true; when false, the check box is drawn with
        /// the disabled look of the shared hidden CheckBox.
        /// </summary>
        public bool CheckBoxEnabled
        {
            get
            {
                return m_checkboxEnabled;
            }
            set
            {
                m_checkboxEnabled = value;
            }
        }
    }
}
