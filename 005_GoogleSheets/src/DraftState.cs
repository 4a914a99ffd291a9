using System;

namespace GoogleSheets {
	/// <summary>
	/// Each text value lives in its own buffer object, created once per instance.
	/// </summary>
	internal sealed class DraftState : ICloneable
	{
		public DraftState()
		{
		}

		public string GetPrimaryText()
		{
			string udfName = primaryBuffer.W();
			return udfName;
		}

		public void SetPrimaryText(string udfName)
		{
			primaryBuffer.K(udfName);
		}

		public string GetSecondaryText()
		{
			string udfValue = secondaryBuffer.W();
			return udfValue;
		}

		public void SetSecondaryText(string udfValue)
		{
			secondaryBuffer.K(udfValue);
		}

		public object Clone()
		{
			// MemberwiseClone copies only the field references, so the copy shares both buffer
			// objects with this one; setting text on either instance also changes the other.
			object result = MemberwiseClone();
			return result;
		}

		// Fields
		private StringHolder primaryBuffer = new StringHolder();

		private StringHolder secondaryBuffer = new StringHolder();
	}
}
