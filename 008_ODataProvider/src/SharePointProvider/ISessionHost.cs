/*
 * Registers three strings, and opens an IQueryResult from a string and an int.
 */
using System.Security.Cryptography;
using EvdeFen.Sql;
namespace SharePointProvider

{
    internal interface ISessionHost

    {


        void Register(string p0, string p1, string p2);


        IQueryResult Open(string p0, int p1);


    }
}
