/*
 * Turns the columns of an EXEC statement into a new parameter collection before the base
 * stored-procedure preparation runs. Each column becomes one parameter named after the column
 * without a leading "@", valued from a bound parameter or from the column's evaluated literal, and
 * carrying the configured preferred date formats. The new collection replaces the bound
 * parameters, so base.Eo renames and validates these names.
 */
namespace ODataProvider
{
    using EvdeFen.Sql;
    using System;

    internal sealed class ExecProcedureCommand : StoredProcedureCommand
    {
        /// <summary>
        /// The procedure comes from the EXEC statement's table rather than from parsing the SQL
        /// text.
        /// </summary>
        protected internal override SqlTable GetProcedureTable()
        {
            return this.t.GetExec().GetTable();
        }

        protected internal override void Eo()
        {
            this.Z();
            QueryParameterCollection parameters = new QueryParameterCollection();
            foreach (SqlColumn current in this.t.GetExec().GetColumns())
            {
                object value;
                string columnName = current.GetColumnName();
                if (columnName.StartsWith("@"))
                {
                    columnName = TextHelper.Substring(columnName, 1);
                }
                if (current.IsValueParameter())
                {
                    string valueParameterName = ((SqlGeneralColumn) current).GetValueParameterName();
                    // Looked up by the value parameter name, while a failed lookup reports the
                    // column name.
                    QueryParameter parameter = ColumnProvider.u(this.w, valueParameterName);
                    if (parameter == null)
                    {
                        object[] args = new object[] { columnName };
                        throw ErrorFactory2.Create("CommandException", "Unable to bind the parameter: {0}.", args);
                    }
                    value = parameter.GetOriginalValue();
                }
                else
                {
                    SqlValue value2;
                    if (current.GetValueExpr() == null)
                    {
                        value2 = null;
                    }
                    else
                    {
                        value2 = current.GetValueExpr().Evaluate();
                    }
                    // A column without a value expression leaves value2 null, which binds a null
                    // value just as a NULL literal does.
                    if (value2 == null || value2.GetValueType() == SqlValueType.NULL)
                    {
                        value = null;
                    }
                    else
                    {
                        value = value2.GetOriginalValue();
                    }
                }
                QueryParameter parameter2 = new QueryParameter(columnName, value);
                // An unset PreferredDateFormats setting gives an empty format list.
                parameter2.SetPreferredDateFormats(ConfigAccess.v.GetConfigAsStringArray(DbOptions.PreferredDateFormats, new string[0]));
                parameters.Add(parameter2);
            }
            // Has to be assigned before base.Eo, which reads these parameters for numeric renaming
            // and validation.
            this.w = parameters;
            base.Eo();
        }
    }
}
