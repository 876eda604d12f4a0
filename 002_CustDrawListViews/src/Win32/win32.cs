/*
 * Native constants and structure layouts that CustomDrawHandler and the list view use to recognise
 * a reflected custom-draw notification and to read or rewrite its data in place. The enums supply
 * message, draw-stage and return-flag values. The sequential structs mirror the native layouts
 * field by field, so their order and sizes must match for GetLParam and StructureToPtr to line up.
 */
using System;
using System.Runtime.InteropServices;

namespace CustDrawListViews.Win32
{
    // Small sub-set of codes defined by the enum message type.
    public enum OCM : int
    {
        OCM__BASE               = (0x2000),
        OCM_COMMAND             = (OCM__BASE + 0x0111),
        OCM_CTLCOLORBTN         = (OCM__BASE + 0x0135),
        OCM_CTLCOLOREDIT        = (OCM__BASE + 0x0133),
        OCM_CTLCOLORDLG         = (OCM__BASE + 0x0136),
        OCM_CTLCOLORLISTBOX     = (OCM__BASE + 0x0134),
        OCM_CTLCOLORMSGBOX      = (OCM__BASE + 0x0132),
        OCM_CTLCOLORSCROLLBAR   = (OCM__BASE + 0x0137),
        OCM_CTLCOLORSTATIC      = (OCM__BASE + 0x0138),
        OCM_CTLCOLOR			= (OCM__BASE + 0x0019),
        OCM_DRAWITEM            = (OCM__BASE + 0x002b),
        OCM_MEASUREITEM         = (OCM__BASE + 0x002c),
        OCM_DELETEITEM          = (OCM__BASE + 0x002d),
        OCM_VKEYTOITEM          = (OCM__BASE + 0x002e),
        OCM_CHARTOITEM          = (OCM__BASE + 0x002f),
        OCM_COMPAREITEM         = (OCM__BASE + 0x0039),
        OCM_HSCROLL             = (OCM__BASE + 0x0114),
        OCM_VSCROLL             = (OCM__BASE + 0x0115),
        // This appears in MSDN for PARENTNOTIFY, not sure of this.
        OCM_PARENTNOTIFY        = (OCM__BASE + 0x0210),
        /// <summary>
        /// WM_NOTIFY (0x4E) reflected back to the sending control by adding the 0x2000 base, giving
        /// 0x204E.
        /// </summary>
        OCM_NOTIFY              = (OCM__BASE + 0x004e)
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct RECT
    {
        public int left;
        public int top;
        public int right;
        public int bottom;
    }


    public struct NMHDR
    {
        public IntPtr hwndFrom;
        public UIntPtr idFrom;
        public Int32 code;
    }

    public enum CDRF : int
    {
        CDRF_DODEFAULT = 0x00000000,
        CDRF_NEWFONT = 0x00000002,
        CDRF_SKIPDEFAULT = 0x00000004,
        CDRF_NOTIFYPOSTPAINT = 0x00000010,
        CDRF_NOTIFYITEMDRAW = 0x00000020,
        /// <summary>
        /// Shares 0x20 with CDRF_NOTIFYITEMDRAW, so OnPrePaint's OR of the two yields just 0x20.
        /// </summary>
        CDRF_NOTIFYSUBITEMDRAW = 0x00000020
    }

    /// <summary>
    /// Draw stages of NMCUSTOMDRAW.dwDrawStage; item and sub-item stages or CDDS_ITEM and
    /// CDDS_SUBITEM into the plain ones.
    /// </summary>
    public enum CDDS : int
    {
        CDDS_PREPAINT = 0x00000001,
        CDDS_POSTPAINT = 0x00000002,
        CDDS_PREERASE = 0x00000003,
        CDDS_POSTERASE = 0x00000004,
        CDDS_ITEM = 0x00010000,
        /// <summary>
        /// Item stages OR in 0x10000, so item pre-paint is 0x10001; OnCustomDraw also ORs in
        /// CDDS_SUBITEM to get 0x30001 for sub-item pre-paint.
        /// </summary>
        CDDS_ITEMPREPAINT = (CDDS_ITEM | CDDS_PREPAINT),
        CDDS_ITEMPOSTPAINT = (CDDS_ITEM | CDDS_POSTPAINT),
        CDDS_ITEMPREERASE = (CDDS_ITEM | CDDS_PREERASE),
        CDDS_ITEMPOSTERASE = (CDDS_ITEM | CDDS_POSTERASE),
        CDDS_SUBITEM = 0x00020000
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct NMCUSTOMDRAW
    {
        public NMHDR hdr;
        public uint dwDrawStage;
        public IntPtr hdc;
        public RECT rc;
        /// <summary>
        /// For a list view this carries the item index, which the list view casts with ToInt32 to
        /// index Items.
        /// </summary>
        public IntPtr dwItemSpec;
        public uint uItemState;
        public IntPtr lItemlParam;
    }

    /// <summary>
    /// The list view's NMLVCUSTOMDRAW, up to iSubItem; the fields after it are not read.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct NMLVCUSTOMDRAW
    {
        public NMCUSTOMDRAW nmcd;
        /// <summary>
        /// Colours are in 0x00BBGGRR order, matching ConvertColor: pure red (255,0,0) becomes
        /// 0x0000FF.
        /// </summary>
        public int clrText;
        public int clrTextBk;
        public int iSubItem;
    }

    public enum NM : int
    {
        NM_FIRST = 0,
        /// <summary>
        /// Negative code -12, compared against NMHDR.code.
        /// </summary>
        NM_CUSTOMDRAW = NM_FIRST - 12
    }
}
