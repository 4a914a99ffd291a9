/*
 * Returns content as a byte array; several row interfaces extend this contract.
 */
namespace FacebookConnector
{
    internal interface IBytesProvider
    {
        byte[] GetBytes();
    }
}
