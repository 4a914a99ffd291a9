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
			// The copy gets buffer objects of its own holding the same text, so setting text on
			// either instance leaves the other unchanged.
			DraftState result = new DraftState();
			result.SetPrimaryText(GetPrimaryText());
			result.SetSecondaryText(GetSecondaryText());
			return result;
		}

		// Fields
		private StringHolder primaryBuffer = new StringHolder();

		private StringHolder secondaryBuffer = new StringHolder();
	}
}
