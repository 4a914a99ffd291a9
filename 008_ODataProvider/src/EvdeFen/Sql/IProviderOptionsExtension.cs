/*
 * Extends provider options: initializes, supplies a data connection, and returns configuration per
 * option.
 */
namespace EvdeFen.Sql
{
    public interface IProviderOptionsExtension
    {
        void Initialize();
        IDataConnection GetDataConnection();
        object GetConfig(DbOptions dboption);
    }
}
