/*
 * Static constructor assigns the inherited fields c, d and u the values 0, 1 and 2.
 */
namespace GoogleSheets
{
    internal sealed class LevelConstants : LevelConstantsBase
    {
        static LevelConstants()
        {
            c = 0;
            d = 1;
            u = 2;
        }

    }
}
