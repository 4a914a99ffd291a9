/*
 * Abstract ApiException subtype whose GetPosition returns the inherited field X.
 */
namespace GoogleSheets
{
    internal abstract class PositionedBase : ApiException
    {
        public int GetPosition()
        {
            return X;
        }

    }
}
