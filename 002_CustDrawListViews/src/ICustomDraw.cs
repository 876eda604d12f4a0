/*
 * Contract through which CustomDrawHandler forwards each custom-draw stage. Each method returns
 * CDRF flags that become the message result, and WindowHandle makes sure only this control's
 * notifications are dispatched.
 */
using System;

namespace CustDrawListViews
{
    public interface ICustomDraw<CDTYPE>
    {
        int OnPrePaint(int idCtrl, ref CDTYPE par);
        int OnPostPaint(int idCtrl, ref CDTYPE par);
        int OnPreErase(int idCtrl, ref CDTYPE par);
        int OnPostErase(int idCtrl, ref CDTYPE par);
        int OnItemPrePaint(int idCtrl, ref CDTYPE par);
        int OnSubItemPrePaint(int idCtrl, ref CDTYPE par);
        int OnItemPostPaint(int idCtrl, ref CDTYPE par);
        int OnSubItemPostPaint(int idCtrl, ref CDTYPE par);
        int OnItemPreErase(int idCtrl, ref CDTYPE par);
        int OnItemPostErase(int idCtrl, ref CDTYPE par);


        IntPtr WindowHandle { get; }

    }



}
