/*
 * The static constructor runs once before first use and sets inherited static fields v, G and f to
 * 0, 1 and 2.
 */
namespace FacebookConnector
{
    internal sealed class StatusCodes : StatusCodesBase
    {
        static StatusCodes()
        {
            v = 0;
            G = 1;
            f = 2;
        }
    }
}
