using System;
using System.Data.Common;
using EvdeFen.Sql;



namespace System.Data.CData.SharePoint
{
	/// <summary>
	/// Transform event handler.
	/// </summary>
	public delegate void SyncTransformEventHandler(Object sender, TransformEventArgs e);
}
