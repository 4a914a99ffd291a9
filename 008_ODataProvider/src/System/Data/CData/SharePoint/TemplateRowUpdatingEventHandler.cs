using System;

namespace System.Data.CData.SharePoint
{
    /// <summary>
    /// A row updating event handler.
    /// </summary>
    delegate void TemplateRowUpdatingEventHandler(Object sender, TemplateRowUpdatingEventArgs e);
}
