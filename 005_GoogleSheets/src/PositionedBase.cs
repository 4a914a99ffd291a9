namespace GoogleSheets
{
    internal abstract class PositionedBase : ApiException
    {
        /// <summary>
        /// Returns the inherited X value as the position.
        /// </summary>
        public int GetPosition()
        {
            int position = X;
            return position;
        }

    }
}
