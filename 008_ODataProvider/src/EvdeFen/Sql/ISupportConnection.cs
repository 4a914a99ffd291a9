/*
 * Lets an object be given a data connection and return it later.
 */
namespace EvdeFen.Sql
{
    public interface ISupportConnection
    {
        void SetConnection(IDataConnection conn);

        IDataConnection GetConnection();
    }

}
