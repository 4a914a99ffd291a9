/*
 * Lists the known schema names and returns a schema's text by name.
 */
using System;
using System.Collections.Generic;

namespace System.Data.CData.SharePoint
{
    public interface ISchemaDefinition
    {
        List<String> ListSchemas();
        String GetSchema(String schemaName);
    }

}
