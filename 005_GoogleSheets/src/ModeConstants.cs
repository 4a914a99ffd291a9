/*
 * Static constructor assigns the inherited fields c, P and l the values 0, 1 and 2.
 */
namespace GoogleSheets
{
    internal sealed class ModeConstants : ConstantBase
    {
        static ModeConstants()
        {
            c = 0;
            P = 1;
            l = 2;
        }
    }
}
