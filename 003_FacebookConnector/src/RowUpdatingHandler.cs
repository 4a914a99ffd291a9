/*
 * Internal delegate with the same parameters as the public RowUpdatingEventHandler.
 */
namespace FacebookConnector
{
    internal delegate void RowUpdatingHandler(object sender, System.Data.Common.RowUpdatingEventArgs e);
}
