using System;

namespace System.Data.CData.SharePoint
{
    /// <summary>
    /// A row was updated handler.
    /// </summary>
    delegate void TemplateRowUpdatedEventHandler(Object sender, TemplateRowUpdatedEventArgs e);
}
