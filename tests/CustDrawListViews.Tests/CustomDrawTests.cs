/*
 * Tests the custom drawing of SelectVisibleCheckboxListView. Each test builds an NM_CUSTOMDRAW
 * notification by hand and hands it, reflected as OCM_NOTIFY, to the list's window target, with
 * drawing going into a red bitmap. The fixture has three items. Plain's sub-item has its own
 * colours and ignores the item style. Hidden has ShowCheckBox false, and Disabled has
 * CheckBoxEnabled false. Tests check the returned CDRF flags and, at item post-paint, the pixels
 * just left of each label where the check box sits.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using CustDrawListViews.Win32;
using Xunit;

namespace CustDrawListViews.Tests
{
    public class CustomDrawTests : IDisposable
    {
        /// <summary>
        /// Pure red is not expected from the window background or a drawn check box, so a pixel
        /// still red was left unpainted.
        /// </summary>
        static readonly Color Paper = Color.FromArgb(255, 0, 0);
        readonly SelectVisibleCheckboxListView list = new SelectVisibleCheckboxListView { CheckBoxes = true, View = View.Details, Size = new Size(300, 100) };
        readonly Bitmap canvas = new Bitmap(300, 100);

        public CustomDrawTests()
        {
            list.Columns.Add("Item", 120);
            list.Columns.Add("Note", 120);
            var plain = new SelectVisibleCheckboxListViewItem("Plain") { UseItemStyleForSubItems = false };
            plain.SubItems.Add("note", Color.FromArgb(0x12, 0x34, 0x56), Color.FromArgb(0xAB, 0xCD, 0xEF), list.Font);
            var hidden = new SelectVisibleCheckboxListViewItem("Hidden") { ShowCheckBox = false };
            hidden.SubItems.Add("note", Color.FromArgb(0x12, 0x34, 0x56), Color.FromArgb(0xAB, 0xCD, 0xEF), list.Font);
            list.Items.AddRange(new ListViewItem[] { plain, hidden, new SelectVisibleCheckboxListViewItem("Disabled") { CheckBoxEnabled = false, UseItemStyleForSubItems = false } });
            // Creating the control makes the window handle that Draw, GetItemRect and the
            // notification's hwndFrom use.
            list.CreateControl();
            using (var g = Graphics.FromImage(canvas)) g.Clear(Paper);
        }

        public void Dispose()
        {
            list.Dispose();
            canvas.Dispose();
        }

        /// <summary>Sends the reflected NM_CUSTOMDRAW as Windows' list view does; returns the result and the structure after it.</summary>
        int Draw(CDDS stage, int item, ref NMLVCUSTOMDRAW cd, IntPtr? from = null, int code = (int)NM.NM_CUSTOMDRAW)
        {
            // The handler acts only on NM_CUSTOMDRAW from this list's own handle. The from and
            // code parameters allow other values.
            cd.nmcd.hdr.hwndFrom = from ?? list.Handle;
            cd.nmcd.hdr.code = code;
            cd.nmcd.dwDrawStage = (uint)stage;
            cd.nmcd.dwItemSpec = (IntPtr)item;
            // A notification's lParam points to its structure, so a copy is placed in unmanaged
            // memory. The handler reads and writes that copy, and it is read back into cd
            // afterwards.
            IntPtr lParam = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(NMLVCUSTOMDRAW)));
            using (var g = Graphics.FromImage(canvas))
            {
                // The bitmap's device context goes in hdc, so anything the handler draws lands in
                // canvas for CheckBoxStrip to read.
                cd.nmcd.hdc = g.GetHdc();
                try
                {
                    Marshal.StructureToPtr(cd, lParam, false);
                    var m = Message.Create(list.Handle, (int)OCM.OCM_NOTIFY, IntPtr.Zero, lParam);
                    list.WindowTarget.OnMessage(ref m);
                    cd = (NMLVCUSTOMDRAW)Marshal.PtrToStructure(lParam, typeof(NMLVCUSTOMDRAW));
                    return m.Result.ToInt32();
                }
                finally
                {
                    // Releasing the HDC ends GDI drawing on canvas before the Graphics is disposed
                    // and its pixels are read.
                    g.ReleaseHdc(cd.nmcd.hdc);
                    Marshal.FreeHGlobal(lParam);
                }
            }
        }

        int Draw(CDDS stage, int item)
        {
            var cd = new NMLVCUSTOMDRAW();
            return Draw(stage, item, ref cd);
        }

        /// <summary>The colours in the 18 pixel strip left of the item's label.</summary>
        Color[] CheckBoxStrip(int item)
        {
            // The 18 columns left of the label are the check box's place, and the bottom row is
            // left out. For example, a label at Y 0 and 17 high gives rows 0 to 15.
            Rectangle label = list.GetItemRect(item, ItemBoundsPortion.Label);
            var colours = new System.Collections.Generic.List<Color>();
            for (int x = label.X - 18; x < label.X; x++)
                for (int y = label.Y; y < label.Bottom - 1; y++)
                    colours.Add(canvas.GetPixel(x, y));
            return colours.ToArray();
        }

        [Fact]
        public void PrePaintAsksForItemNotifications()
        {
            // List pre-paint asks for item notifications. Item pre-paint asks for sub-item and
            // post-paint stages, where colours and check boxes are handled.
            Assert.Equal((int)CDRF.CDRF_NOTIFYITEMDRAW, Draw(CDDS.CDDS_PREPAINT, 0));
            Assert.Equal((int)(CDRF.CDRF_NOTIFYSUBITEMDRAW | CDRF.CDRF_NOTIFYPOSTPAINT), Draw(CDDS.CDDS_ITEMPREPAINT, 0));
        }

        [Fact]
        public void AHiddenCheckBoxIsPaintedOverWithTheWindowColour()
        {
            // SKIPDEFAULT means the list did the drawing itself. With ShowCheckBox false every
            // strip pixel is the window colour.
            Assert.Equal((int)CDRF.CDRF_SKIPDEFAULT, Draw(CDDS.CDDS_ITEMPOSTPAINT, 1));
            Assert.All(CheckBoxStrip(1), c => Assert.Equal(SystemColors.Window.ToArgb(), c.ToArgb()));
        }

        [Fact]
        public void ADisabledCheckBoxIsDrawnInItsPlace()
        {
            // No red pixel is left and at least one differs from the window colour, so more than
            // plain background was drawn.
            Assert.Equal((int)CDRF.CDRF_SKIPDEFAULT, Draw(CDDS.CDDS_ITEMPOSTPAINT, 2));
            Color[] strip = CheckBoxStrip(2);
            Assert.DoesNotContain(strip, c => c.ToArgb() == Paper.ToArgb());
            Assert.Contains(strip, c => c.ToArgb() != SystemColors.Window.ToArgb());
        }

        [Fact]
        public void AnOrdinaryItemIsLeftToTheDefaultDrawing()
        {
            // With both options at their defaults the list returns DODEFAULT and draws nothing, so
            // the strip stays red.
            Assert.Equal((int)CDRF.CDRF_DODEFAULT, Draw(CDDS.CDDS_ITEMPOSTPAINT, 0));
            Assert.All(CheckBoxStrip(0), c => Assert.Equal(Paper.ToArgb(), c.ToArgb()));
        }

        /// <summary>
        /// COLORREF is 0x00BBGGRR, so 0x12,0x34,0x56 becomes 0x563412 and 0xAB,0xCD,0xEF becomes
        /// 0xEFCDAB, with NEWFONT reported. Item 1 keeps its item style and item 2 has no sub-item,
        /// so both keep the 7 and 9 passed in.
        /// </summary>
        [Theory]
        [InlineData(0, 0x563412, 0xEFCDAB, CDRF.CDRF_NOTIFYPOSTPAINT | CDRF.CDRF_NEWFONT)]
        [InlineData(1, 7, 9, CDRF.CDRF_NOTIFYPOSTPAINT)]
        [InlineData(2, 7, 9, CDRF.CDRF_NOTIFYPOSTPAINT)]
        public void SubItemPrePaintTakesTheSubItemColoursUnlessTheItemStyleRules(int item, int text, int back, CDRF result)
        {
            var cd = new NMLVCUSTOMDRAW { clrText = 7, clrTextBk = 9, iSubItem = 1 };
            Assert.Equal((int)result, Draw(CDDS.CDDS_SUBITEM | CDDS.CDDS_ITEMPREPAINT, item, ref cd));
            Assert.Equal(text, cd.clrText);
            Assert.Equal(back, cd.clrTextBk);
        }

        [Fact]
        public void NotificationsThatAreNotThisWindowsCustomDrawGoToTheBaseControl()
        {
            var handler = new CustomDrawHandler<NMLVCUSTOMDRAW>(list);
            var cd = new NMLVCUSTOMDRAW();
            // Two cases: sender 1234 instead of the list's handle, and the list's own handle with
            // code -2 rather than NM_CUSTOMDRAW.
            foreach (var (from, code) in new[] { (IntPtr.Zero + 1234, (int)NM.NM_CUSTOMDRAW), (list.Handle, -2) })
            {
                cd.nmcd.hdr.hwndFrom = from;
                cd.nmcd.hdr.code = code;
                IntPtr lParam = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(NMLVCUSTOMDRAW)));
                Marshal.StructureToPtr(cd, lParam, false);
                var m = Message.Create(list.Handle, (int)OCM.OCM_NOTIFY, IntPtr.Zero, lParam);
                handler.HandleReflectedCustDrawMessage(ref m);
                Marshal.FreeHGlobal(lParam);
                // MessageHandled false and a zero Result are expected, leaving the message for the
                // base control.
                Assert.False(handler.MessageHandled);
                Assert.Equal(IntPtr.Zero, m.Result);
            }
        }
    }
}
