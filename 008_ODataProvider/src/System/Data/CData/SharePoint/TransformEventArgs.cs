using System;

namespace System.Data.CData.SharePoint
{
	/// <summary>The data of a SyncTransformSchema or SyncTransformRow event.</summary>
	public class TransformEventArgs : EventArgs
	{
	}
}
