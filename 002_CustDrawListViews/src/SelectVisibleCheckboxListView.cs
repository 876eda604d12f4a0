using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace CustDrawListViews
{
	//=========================================================================
	/// <summary>
	/// List view that can hide the check box of an item or draw it disabled.
	/// </summary>
	//=========================================================================
	public class SelectVisibleCheckboxListView : System.Windows.Forms.ListView, ICustomDraw<Win32.NMLVCUSTOMDRAW>
	{
        //=====================================================================
        // Windows Form Designer variables
        private System.ComponentModel.Container components = null;

        //---------------------------------------------------------------------
        /// <summary>
        /// CheckBox utility for facilitating the custom draw methodology for 
        /// proper highlighting of checkbox states.
        /// </summary>
        //---------------------------------------------------------------------
        private static CheckBox chk;

        //---------------------------------------------------------------------
        /// <summary>
        /// Instantiate a custom draw handler for a Multi-Column List view.
        /// </summary>
        //---------------------------------------------------------------------
        private CustomDrawHandler<Win32.NMLVCUSTOMDRAW> m_custDrawHandler = null;

		//=====================================================================
		// Construction/Destruction

		//---------------------------------------------------------------------
		/// <summary>
		/// Constructor that initializes custom draw event
		/// handling and a custom draw CheckBox object.
		/// </summary>
		//---------------------------------------------------------------------
		public SelectVisibleCheckboxListView()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			// Setup the hidden check box.
			if (chk == null)
			{
				// One hidden, disabled CheckBox is shared by every instance and used only as a
				// picture source for the disabled look.
				chk = new System.Windows.Forms.CheckBox();
				chk.Visible = false;
                chk.Enabled = false;
                chk.BackColor = System.Drawing.SystemColors.Window;
			}

            // Initialize the ICustomDraw compliant handler class.
            m_custDrawHandler = new CustomDrawHandler<Win32.NMLVCUSTOMDRAW>(this);
		}


        //---------------------------------------------------------------------
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        //---------------------------------------------------------------------
        protected override void Dispose(bool disposing)
        {
            if (disposing == true)
            {
                if (null != components)
                    components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Packs a colour as a COLORREF, red in the low byte: for example R=0x12, G=0x34, B=0x56
        /// gives 0x563412. Alpha is dropped.
        /// </summary>
        private static int ConvertColor(Color c)
        {
            return c.R | (c.G << 8) | (c.B << 16);
        }

		//=====================================================================
		// Methods


		//---------------------------------------------------------------------
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		//---------------------------------------------------------------------
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }

		//---------------------------------------------------------------------
		/// <summary>
		///	Override to the WndProc method that performs custom draw 
		/// message handling.
		/// </summary>
		//---------------------------------------------------------------------
		protected override void WndProc(ref Message m) 
		{
            // Custom-draw notifications this handler takes must not reach base.WndProc, or the
            // base control would set its own result.
            m_custDrawHandler.HandleReflectedCustDrawMessage(ref m);
            if (!m_custDrawHandler.MessageHandled)
                base.WndProc(ref m);
        } // End of WndProc method


        public int OnPrePaint(int idCtrl, ref Win32.NMLVCUSTOMDRAW par)
        {
            // Asks for per-item notifications at the start of each paint cycle; without this, none
            // of the item or sub-item methods below are called.
            return (int)Win32.CDRF.CDRF_NOTIFYITEMDRAW
                | (int)Win32.CDRF.CDRF_NOTIFYSUBITEMDRAW;
        }

        public int OnPostPaint(int idCtrl, ref Win32.NMLVCUSTOMDRAW par)
        {
            return (int)Win32.CDRF.CDRF_DODEFAULT;
        }

        public int OnPreErase(int idCtrl, ref Win32.NMLVCUSTOMDRAW par)
        {
            return (int)Win32.CDRF.CDRF_DODEFAULT;
        }

        public int OnPostErase(int idCtrl, ref Win32.NMLVCUSTOMDRAW par)
        {
            return (int)Win32.CDRF.CDRF_DODEFAULT;
        }

        public int OnItemPrePaint(int idCtrl, ref Win32.NMLVCUSTOMDRAW par)
        {
            // NOTIFYPOSTPAINT is what makes OnItemPostPaint run, so the check box can be painted
            // over after the control has drawn the row.
            return (int)Win32.CDRF.CDRF_NOTIFYSUBITEMDRAW | (int)Win32.CDRF.CDRF_NOTIFYPOSTPAINT;
        }

        //---------------------------------------------------------------------
        /// <summary>
        /// Handles custom draw event sub item pre-paint
        /// method and changes foreground and background color when the
        /// list view does not use item style for sub-items.
        /// </summary>
        /// <param name="idCtrl"></param>
        /// <param name="par">
        /// The custom draw event structure reference.
        /// </param>
        /// <returns></returns>
        //---------------------------------------------------------------------
        public int OnSubItemPrePaint(int idCtrl, ref Win32.NMLVCUSTOMDRAW par)
        {
            int iRv = (int)Win32.CDRF.CDRF_NOTIFYPOSTPAINT;

            // dwItemSpec holds the row index for item and sub-item stages.
            ListViewItem lvi = Items[par.nmcd.dwItemSpec.ToInt32()];

            // A column past the item's sub-items keeps the control's colours.
            if (!lvi.UseItemStyleForSubItems && par.iSubItem < lvi.SubItems.Count)
            {
                // The colours take effect because CustomDrawHandler writes the changed structure
                // back to lParam.
                par.clrText = ConvertColor(lvi.SubItems[par.iSubItem].ForeColor);
                par.clrTextBk = ConvertColor(lvi.SubItems[par.iSubItem].BackColor);
                iRv |= (int)(Win32.CDRF.CDRF_NEWFONT);
            }

            return iRv;
        }


        //---------------------------------------------------------------------
        /// <summary>
        /// Handle the item post paint event that clears the check box of an
        /// item that hides it, or draws it disabled for an item whose check
        /// box is not enabled.
        /// </summary>
        /// <param name="idCtrl"></param>
        /// <param name="par"></param>
        /// <returns></returns>
        //---------------------------------------------------------------------
        public int OnItemPostPaint(int idCtrl, ref Win32.NMLVCUSTOMDRAW par)
        {
            // Draw checkbox
            SelectVisibleCheckboxListViewItem lvi = this.Items[par.nmcd.dwItemSpec.ToInt32()] as SelectVisibleCheckboxListViewItem ;

            // Only interested in items that hide their check box or show it disabled
            if (lvi == null || (lvi.ShowCheckBox && lvi.CheckBoxEnabled))
            {
                // Items of other types, or with a visible enabled check box, are left as the
                // control drew them.
                return (int)Win32.CDRF.CDRF_DODEFAULT;
            }

            Graphics gfx = Graphics.FromHdc(par.nmcd.hdc); 
            try
            {
                // The check box sits to the left of the label, so an 18 pixel strip just before
                // the label rectangle is taken as its area.
                Rectangle r = GetItemRect(par.nmcd.dwItemSpec.ToInt32(), ItemBoundsPortion.Label);
                r.X -= 18;
                r.Width = 18; // This probably won't work if displaying the check box in a column other than the first.
                r.Height -= 1; // ignore highlight border.

                // Does the listview want to display the check boxes?
                if (!lvi.ShowCheckBox)
                {
                    // Paints over the check box already drawn so that it disappears.
                    gfx.FillRectangle(SystemBrushes.Window, r);
                }
                else if (!lvi.CheckBoxEnabled)
                {
                    // clear the area and draw the checkbox
                    Bitmap bmp = new Bitmap(chk.Width, chk.Height);
                    try
                    {
                        chk.DrawToBitmap(bmp, new Rectangle(0, 0, chk.Width, chk.Height));
                        // The area is cleared first so no part of the native check box shows
                        // around the smaller picture.
                        gfx.FillRectangle(SystemBrushes.Window, r);
                        gfx.DrawImage(bmp,
                                            new Rectangle(r.X + 2, r.Y + (r.Height - 16) / 2, 16, 16),
                                            new Rectangle(0, 3 /* because the actual drawn area of a checkbox drawn onto a bitmap is offset */, 16, 16),
                                            GraphicsUnit.Pixel);
                    }
                    finally
                    {
                        if (null != bmp)
                            bmp.Dispose();
                    }
                }
            }
            finally
            {
                if (null != gfx)
                    gfx.Dispose();
            }
            // Reached only after painting over the check box.
            return (int)Win32.CDRF.CDRF_SKIPDEFAULT;
		}

        public int OnItemPreErase(int idCtrl, ref Win32.NMLVCUSTOMDRAW par)
        {
            return (int)Win32.CDRF.CDRF_DODEFAULT;
        }

        public int OnItemPostErase(int idCtrl, ref Win32.NMLVCUSTOMDRAW par)
        {
            return (int)Win32.CDRF.CDRF_DODEFAULT;
        }

        public int OnSubItemPostPaint(int idCtrl, ref Win32.NMLVCUSTOMDRAW par)
        {
            return (int)Win32.CDRF.CDRF_DODEFAULT;
        }

        public IntPtr WindowHandle
        {
            get
            {
                // The control's native handle; the custom-draw handler compares it with hwndFrom.
                return Handle;
            }
        }
    }
}
