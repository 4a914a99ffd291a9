using System.Data.Common;

using System.Data.CData.Facebook;



namespace System.Data.CData.Facebook {
   	/// <summary>
   	/// Represents the method that will handle a RowUpdating event.
   	/// </summary>
  	public delegate void RowUpdatingEventHandler (object sender, System.Data.Common.RowUpdatingEventArgs e);
  	
   	/// <summary>
   	/// Represents the method that will handle a RowUpdated event.
   	/// </summary>
  	public delegate void RowUpdatedEventHandler (object sender, System.Data.Common.RowUpdatedEventArgs e);
	
   	/// <summary>
   	/// Represents the method that will handle a template RowUpdating event.
   	/// </summary>
  	internal delegate void TemplateRowUpdatingEventHandler (object sender, TemplateRowUpdatingEventArgs e);
  	
   	/// <summary>
   	/// Represents the method that will handle a template RowUpdated event.
   	/// </summary>
  	internal delegate void TemplateRowUpdatedEventHandler (object sender, TemplateRowUpdatedEventArgs e);
}
