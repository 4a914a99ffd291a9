using System;
using System.Data.Common;

namespace System.Data.CData.SharePoint
{
    /// <summary>
    /// A row updating event handler.
    /// </summary>
    public delegate void RowUpdatingEventHandler(Object sender, RowUpdatingEventArgs e);
}
