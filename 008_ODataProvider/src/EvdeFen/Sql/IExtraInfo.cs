/*
 * Gives named string details, with a method listing every available name.
 */
using System;

namespace EvdeFen.Sql
{
    public interface IExtraInfo
    {
        String GetExtraInfo(String infoName);
        String[] ListExtraInfoNames();
    }
}
