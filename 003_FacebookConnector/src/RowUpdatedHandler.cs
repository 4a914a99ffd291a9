/*
 * Internal delegate with the same parameters as the public RowUpdatedEventHandler.
 */
namespace FacebookConnector
{
    internal delegate void RowUpdatedHandler(object sender, System.Data.Common.RowUpdatedEventArgs e);
}
