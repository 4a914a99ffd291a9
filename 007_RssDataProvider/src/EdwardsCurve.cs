/*
 * Accepts only EdDSA curve ids 3 and 4, throwing for any other, and exposes the stored id.
 */
namespace RssDataProvider
{
	internal sealed class EdwardsCurve
	{
		private int curveId;

		public EdwardsCurve(int id)
		{
			if (id != 3 && id != 4)
			{
				throw new FtpException2(280, "Invalid EdDSA curve.");
			}
			curveId = id;
		}

		public int GetCurveId()
		{
			return curveId;
		}
	}
}
