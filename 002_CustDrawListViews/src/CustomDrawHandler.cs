using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using CustDrawListViews.Win32;
using System.Diagnostics;

namespace CustDrawListViews
{
    /// <summary>
    /// Routes NM_CUSTOMDRAW notifications reflected to the control itself to the matching
    /// ICustomDraw method; CDTYPE is the full custom-draw structure read from and written back to
    /// lParam.
    /// </summary>
    public class CustomDrawHandler<CDTYPE>
    {
        // References a ICustomDraw compliant interface that contains the events that reference the 
        // custom draw method calls.
        private ICustomDraw<CDTYPE> m_interfaceCustDraw = null;

        //---------------------------------------------------------------------
        /// <summary>
        /// Simple constructor which records a reference to a suitable interface.
        /// </summary>
        /// <param name="interfaceCustDraw">ICustomDraw interface that defines the types of custom draw messages that are to be handled.</param>
        //---------------------------------------------------------------------
        public CustomDrawHandler(ICustomDraw<CDTYPE> interfaceCustDraw)
        {
            m_interfaceCustDraw = interfaceCustDraw;
        }

        //=====================================================================
        // Methods


        private bool m_bMessageHandled = false;
        /// <summary>
        /// True only when the most recent call to HandleReflectedCustDrawMessage took the message;
        /// callers must read it right after that call, because every call resets it.
        /// </summary>
        public bool MessageHandled
        {
            get
            {
                return m_bMessageHandled;
            }
        }

        //---------------------------------------------------------------------
        /// <summary>
        /// Method that handles the custom draw events of a listview or treeview
        /// </summary>
        /// <param name="msg">
        /// The message parameter of the WndProc method that was passed to the caller.
        /// </param>
        /// <returns>
        /// The return value must be ignored.
        /// </returns>
        //---------------------------------------------------------------------
        public IntPtr HandleReflectedCustDrawMessage(ref Message msg)
        {
            IntPtr pRv = IntPtr.Zero;
            // Reset first so that a message that is not ours is never reported as handled because
            // of an earlier one.
            m_bMessageHandled = false;

            // Check if it is a custom draw event.
            if (msg.Msg == (int)OCM.OCM_NOTIFY)
            {
                NMHDR hdr = (NMHDR)msg.GetLParam(typeof(NMHDR));
                // Only notifications sent by this window are taken; a custom-draw notification
                // from any other window falls through to the default window procedure.
                if (hdr.code == (int)NM.NM_CUSTOMDRAW && hdr.hwndFrom == m_interfaceCustDraw.WindowHandle)
                {
                    // The result the control acts on travels in msg.Result, not in the return
                    // value of this method.
                    msg.Result = (IntPtr)OnCustomDraw(msg.WParam.ToInt32(), msg);
                    m_bMessageHandled = true;
                }
            }

            // Always zero.
            return pRv;
        }


        private int OnCustomDraw(int idCtrl, Message msg)
        {
            int iRetVal = 0;

            NMCUSTOMDRAW nmcd = (NMCUSTOMDRAW)msg.GetLParam(typeof(NMCUSTOMDRAW));
            // The same lParam is read twice: NMCUSTOMDRAW to pick the draw stage, and CDTYPE so
            // the handler can change the fields that follow it.
            CDTYPE cd = (CDTYPE)msg.GetLParam(typeof(CDTYPE));
            switch (nmcd.dwDrawStage)
            {
                case (uint)CDDS.CDDS_PREPAINT:
                    iRetVal = m_interfaceCustDraw.OnPrePaint(idCtrl, ref cd);
                    break;

                case (uint)CDDS.CDDS_POSTPAINT:
                    iRetVal = m_interfaceCustDraw.OnPostPaint(idCtrl, ref cd);
                    break;

                case (uint)CDDS.CDDS_PREERASE:
                    iRetVal = m_interfaceCustDraw.OnPreErase(idCtrl, ref cd);
                    break;

                case (uint)CDDS.CDDS_POSTERASE:
                    iRetVal = m_interfaceCustDraw.OnPostErase(idCtrl, ref cd);
                    break;

                case (uint)CDDS.CDDS_ITEMPREPAINT:
                    iRetVal = m_interfaceCustDraw.OnItemPrePaint(idCtrl, ref cd);
                    break;

                // Sub-item stages arrive with CDDS_SUBITEM or-ed into the stage, so they have to
                // be matched as combined values.
                case (uint)CDDS.CDDS_SUBITEM | (uint)CDDS.CDDS_ITEMPREPAINT:
                    iRetVal = m_interfaceCustDraw.OnSubItemPrePaint(idCtrl, ref cd);
                    break;

                case (uint)CDDS.CDDS_ITEMPOSTPAINT:
                    iRetVal = m_interfaceCustDraw.OnItemPostPaint(idCtrl, ref cd);
                    break;

                case (uint)CDDS.CDDS_SUBITEM | (uint)CDDS.CDDS_ITEMPOSTPAINT:
                    iRetVal = m_interfaceCustDraw.OnSubItemPostPaint(idCtrl, ref cd);
                    break;

                case (uint)CDDS.CDDS_ITEMPREERASE:
                    iRetVal = m_interfaceCustDraw.OnItemPreErase(idCtrl, ref cd);
                    break;

                case (uint)CDDS.CDDS_ITEMPOSTERASE:
                    iRetVal = m_interfaceCustDraw.OnItemPostErase(idCtrl, ref cd);
                    break;

                default:
                    // An unmatched stage returns zero, which asks the control to draw as it
                    // normally would.
                    System.Diagnostics.Debug.Print("Unhandled custom draw message: " + nmcd.dwDrawStage);
                    break;
            }

            // Copies the handler's changes, such as text colours, back into the native structure;
            // without it, changes made through ref cd would be lost.
            Marshal.StructureToPtr(cd, msg.LParam, false);
            return iRetVal;
        }

    }
}
