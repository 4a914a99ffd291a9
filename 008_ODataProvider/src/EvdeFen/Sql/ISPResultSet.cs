/*
 * Reads a stored procedure's output parameters, its output values by name and its return value,
 * each converted to a requested type.
 */
using System;

using ODataProvider;

namespace EvdeFen.Sql
{
    public interface ISPResultSet
    {
        SpParameterInfo[] GetOutputParameters();

        Object GetOutputValue(String parameterName, int dataType);

        Object GetReturnValue(int dataType);
    }

}
