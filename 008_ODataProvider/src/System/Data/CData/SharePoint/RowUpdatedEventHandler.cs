using System;
using System.Data.Common;

namespace System.Data.CData.SharePoint
{
    /// <summary>
    /// A row was updated handler.
    /// </summary>
    public delegate void RowUpdatedEventHandler(Object sender, RowUpdatedEventArgs e);
}
