/*
 * Builds a details-view list with check boxes and three items, each trying one per-item option: a
 * sub-item with its own colours, a hidden check box, and a check box that is disabled but checked.
 * The list fills a small window.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace CustDrawListViews.Example
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            var list = new SelectVisibleCheckboxListView { Dock = DockStyle.Fill, CheckBoxes = true, View = View.Details };
            list.Columns.Add("Item", 160);
            list.Columns.Add("Note", 160);

            var plain = new SelectVisibleCheckboxListViewItem("Plain");
            plain.SubItems.Add("coloured sub-item", Color.White, Color.DarkBlue, list.Font);
            // Without this the item's own style covers its sub-items, so the white on dark blue
            // set just above would not show.
            plain.UseItemStyleForSubItems = false;
            var hidden = new SelectVisibleCheckboxListViewItem("Hidden check box") { ShowCheckBox = false };
            hidden.SubItems.Add("ShowCheckBox false");
            var disabled = new SelectVisibleCheckboxListViewItem("Disabled check box") { CheckBoxEnabled = false, Checked = true };
            disabled.SubItems.Add("CheckBoxEnabled false");
            list.Items.AddRange(new ListViewItem[] { plain, hidden, disabled });

            var form = new Form { Text = "SelectVisibleCheckboxListView", ClientSize = new Size(340, 120) };
            form.Controls.Add(list);
            // Application.Run blocks until the window is closed, and STAThread above gives Windows
            // Forms the single-threaded apartment it needs.
            Application.Run(form);
        }
    }
}
