/*
 * Reports the columns of a SharePoint list as one result per column, carrying its name, type,
 * flags and sizes. Execute wraps this object in an IOptionWriterGc, applies the options and calls
 * writer.Gx with the list variable. WriteRowBulk turns each callback into a ColumnInfo2 and adds
 * it to the shared columns list. Afterwards SortColumns puts key columns first and the rest in
 * InternalName order. Execute then sets output properties for each column and pushes it.
 * Certificate checks go through WriteBulkFlagged, which relies on the stored arguments.
 */
using System;
using System.Collections.Generic;


namespace ODataProvider
{
    internal class ListColumnsAction : ConnectionCommandBase, IJsonBulkWriter
    {
        private CommandArguments context;
        private IOptionWriterGc writer;
        /// <summary>
        /// Filled by WriteRowBulk while writer.Gx runs, then replaced by the sorted list that
        /// SortColumns returns.
        /// </summary>
        private ValueList<ColumnInfo2> columns = new ValueList<ColumnInfo2>();

        public void Execute(CommandArguments args)
        {
            context = args;
            writer = new IOptionWriterGc((IJsonBulkWriter)this);
            // The writer field must exist before Gx is called, because WriteRowBulk reads column
            // details through it during the callback.
            SharePointConnectionBuilder.WriteOptionsGc(args, writer);

            if (StringHelper.IsGoogleAppEngine())
            {
                StringHelper.ApplyCertificateFilter(args, null);
                writer.Gc("UsePlatformHTTPClient=true");
            }
            try
            {
                writer.Gx(args.GetVariable("list"));
            }
            catch (BatchException e)
            {
                SharePointConnectionBuilder.LogDiagnosticsGcWithException(args, writer, e);
                SharePointConnectionBuilder.ThrowUnlessIgnorable(e);
            }
            columns = SortColumns(columns);
            for (int i = 0; i < columns.G(); i++)
            {
                ColumnInfo2 column = columns.Cy(i);
                context.SetProperty("name", column.InternalName);
                // A Calculated column with a non-empty ResultType is reported with the result type
                // in parentheses, for example "Calculated(Number)". An empty ResultType leaves
                // just "Calculated".
                if (column.FieldType.Equals("Calculated") && !column.ResultType.Equals(""))
                {
                    context.SetProperty("type", column.FieldType + "(" + column.ResultType + ")");
                }
                else
                {
                    context.SetProperty("type", column.FieldType);
                }
                // For taxonomy columns the three ids are requested through writer.Gc with paths
                // built from ColumnIndex. For example, the fourth field uses
                // "ListFields[3].SspId".
                if (column.FieldType.Equals("TaxonomyFieldType"))
                {
                    context.SetProperty("termstoreid", writer.Gc("ListFields[" + column.ColumnIndex + "].SspId"));
                    context.SetProperty("termsetid", writer.Gc("ListFields[" + column.ColumnIndex + "].TermSetId"));
                    context.SetProperty("anchorid", writer.Gc("ListFields[" + column.ColumnIndex + "].AnchorId"));
                }
                // Numbers and bools become text through string concatenation. A bool therefore
                // appears as "True" or "False", and an unset ColumnSize appears as "-1".
                context.SetProperty("columnsize", "" + column.ColumnSize);
                context.SetProperty("displayname", column.DisplayName);
                context.SetProperty("isrequired", "" + column.IsRequired);
                context.SetProperty("hidden", "" + column.IsHidden);
                context.SetProperty("iskey", "" + column.IsKey);
                context.SetProperty("readonly", "" + column.IsReadOnly);
                context.SetProperty("frombasetype", "" + column.FromBaseType);
                context.SetProperty("filterable", "" + column.IsFilterable);
                // Each column produces one pushed result, with InternalName as its message.
                context.PushResultWithMessage(column.InternalName, "");
            }
            // Diagnostics are logged after every column is pushed, including after an exception
            // that ThrowUnlessIgnorable let through.
            SharePointConnectionBuilder.LogDiagnosticsGc(args, writer);
        }

        public string GetDefinition()
        {
            string str = "<mirorel:info desc='Lists all the columns of a list on a SharePoint site.'>" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + SharePointConnectionBuilder.ListInputSchema + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><output name=displayname\t  desc='User friendly column name.' /><output name=isrequired   \tdesc='Indicates whether it is a required value.' /><output name=name         \tdesc='The internal name of the column. This can be used to pass into the &apos;GetListItem&apos; operation.' /><output name=type         \tdesc='The data type of the column.' /><output name=termstoreid   \tdesc='TermStore ID that TermSets belong to.' /><output name=termsetid     \tdesc='The termSetId of the specified term.' /><output name=anchorid     \tdesc='The anchorId of the term column.' /><output name=hidden     \t  desc='Boolean describing if the column is a hidden column.' /><output name=iskey     \t    desc='Boolean describing if the column is the primary key.' /><output name=readonly     \tdesc='Boolean indicating if the column is read only.' /></mirorel:info>";
            return str;
        }

        /// <summary>
        /// Partitions the columns into key and non-key lists. Only the non-key list is sorted; the
        /// key columns are then placed in front of it.
        /// </summary>
        private ValueList<ColumnInfo2> SortColumns(ValueList<ColumnInfo2> source)
        {
            ValueList<ColumnInfo2> keyColumns = new ValueList<ColumnInfo2>();
            ValueList<ColumnInfo2> otherColumns = new ValueList<ColumnInfo2>();
            ColumnEnumerator<ColumnInfo2> enumerator = source.b();
            try
            {
                while (enumerator.MoveNext())
                {
                    ColumnInfo2 column = enumerator.Current;
                    // A column counts as a key when IsKey is already set or its name is "id" in
                    // any case. IsKey is then forced to true, so the "iskey" output reads True for
                    // it.
                    if (column.IsKey || column.InternalName.ToLower().Equals("id"))
                    {
                        column.IsKey = true;
                        keyColumns.Add(column);
                    }
                    else
                    {
                        otherColumns.Add(column);
                    }
                }
            }
            finally
            {
                if (enumerator != null)
                {
                    ((IDisposable)enumerator).Dispose();
                }
            }
            // The non-key columns are sorted as a List through ColumnInfo2.CompareTo and then
            // written back into otherColumns.
            List<ColumnInfo2> sorted = otherColumns.i();
            sorted.Sort();
            otherColumns.s(sorted);
            enumerator = keyColumns.b();
            try
            {
                while (enumerator.MoveNext())
                {
                    // Inserting each key column at position 0 reverses their order. Key columns A
                    // then B end up as B, A, followed by the sorted remainder.
                    otherColumns.Insert(0, enumerator.Current);
                }
            }
            finally
            {
                if (enumerator != null)
                {
                    ((IDisposable)enumerator).Dispose();
                }
            }
            return otherColumns;
        }

        public void WriteRowBulk(string fieldType, string internalName, string displayName, bool required, string description)
        {
            ColumnInfo2 column = new ColumnInfo2();
            // ColumnIndex is taken as writer.V() - 1 at the moment of the callback. Every
            // per-column lookup below uses it, and so do the ListFields paths in Execute.
            column.ColumnIndex = writer.V() - 1;
            column.FieldType = fieldType;
            // ResultType is read only for Calculated columns and the taxonomy ids only for
            // TaxonomyFieldType. Other columns keep the "" defaults.
            if (fieldType.Equals("Calculated"))
            {
                column.ResultType = writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("ResultType"));
            }
            else if (fieldType.Equals("TaxonomyFieldType"))
            {
                column.SspId = writer.Gc("ListFields[" + column.ColumnIndex + "].SspId");
                column.TermSetId = writer.Gc("ListFields[" + column.ColumnIndex + "].TermSetId");
                column.AnchorId = writer.Gc("ListFields[" + column.ColumnIndex + "].AnchorId");
            }
            column.InternalName = internalName;
            column.DisplayName = displayName;
            column.Description = description;
            column.IsRequired = required;
            column.IsHidden = writer.l(column.ColumnIndex);
            column.IsKey = writer.V(column.ColumnIndex);
            column.IsReadOnly = writer.s(column.ColumnIndex);
            column.FromBaseType = writer.e(column.ColumnIndex);
            column.ColumnSize = writer.c(column.ColumnIndex);
            // If the filterable lookup throws CompileException, IsFilterable keeps its default of
            // true. ToBool is also given true as its fallback.
            try
            {
                column.IsFilterable = StringHelper.ToBool(writer.a(column.ColumnIndex), true);
            }
            catch (CompileException)
            {
            }
            columns.Add(column);
        }

        public void WriteRowSet(string first, string second, string third, string fourth, string fifth)
        {
        }

        public void WriteRowCounted(string first, string second, string third, string fourth, int count)
        {
        }

        public void WriteNumberedBulk(int number, string text)
        {
        }

        public void WriteBulk(string first, int second, int third, string fourth, string fifth,
                string sixth, string seventh, int eighth, string ninth)
        {
        }

        public void WriteBulkPair(string first, string second)
        {
        }

        public void WriteBulkQuad(string first, string second, string third, string fourth)
        {
        }

        /// <summary>
        /// Certificate check hook; any exception rejects the certificate.
        /// </summary>
        public void WriteBulkFlagged(byte[] certificate, string subject, string issuer, string status, bool[] accept)
        {
            try
            {
                // The verdict travels through accept[0]: the incoming value goes to
                // CertificateFilter, and its answer replaces it.
                accept[0] = CertificateFilter.AcceptsCertificate(context, certificate, accept[0]);
            }
            catch (Exception)
            {
                accept[0] = false;
            }
        }

        public void WriteBulkLabel(string label)
        {
        }
    }

    /// <summary>
    /// Holds one list column's metadata between WriteRowBulk and Execute. Instances are ordered by
    /// the culture-sensitive String.Compare of InternalName. CompareTo casts its argument to
    /// ColumnInfo2, so comparing with any other type throws InvalidCastException. ColumnSize and
    /// ColumnIndex default to -1 until the writer supplies values.
    /// </summary>
    internal sealed class ColumnInfo2 : IComparable
    {
        public String DisplayName = "";
        public String InternalName = "";
        public String Description = "";
        public String FieldType = "";
        public String ResultType = "";
        public String SspId = "";
        public String TermSetId = "";
        public String AnchorId = "";
        public bool FromBaseType = false;
        public bool IsRequired = false;
        public bool IsHidden = false;
        public bool IsKey = false;
        public bool IsReadOnly = false;
        public bool IsFilterable = true;
        public int ColumnSize = -1;
        public int ColumnIndex = -1;

        public int CompareTo(object other)
        {
            int i = String.Compare(this.InternalName, ((ColumnInfo2)other).InternalName);
            return i;
        }
    }
}
