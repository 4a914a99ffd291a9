/*
 * Adds list items through a ConfigWriterUtc. Execute selects the list, requires the name and value
 * inputs to have equal counts, builds item rows on the writer, writes ReturnItems=True and calls
 * writer.b(). In the itemcount branch it builds kQ(itemcount) rows from the fieldname input. In
 * the default branch it builds a single row from the parallel name, value and format inputs. In
 * both branches, values formatted datetime go through ToIsoDateString and values formatted boolean
 * become 1 or 0. The itemcount branch outputs the raw SOAPResponse and tolerates error 909; the
 * default branch outputs the new item's ID.
 */
using System;
using System.Collections.Generic;

namespace SharePointProvider
{
    internal class AddListItemAction : IOperation, ISoapCallback
    {

        /// <summary>
        /// Assigned at the top of Execute for OnChunk.
        /// </summary>
        private ListQueryStatement statement;

        public void Execute(ListQueryStatement statement)
        {
            this.statement = statement;
            ConfigWriterUtc writer = new ConfigWriterUtc(this);

            SharePointConnectionBuilder.WriteUtcConnectionSettings(statement, writer);

            // When CamlHelpers.W() is true, CamlHelpers.dm runs on the statement and the writer
            // receives UsePlatformHTTPClient=true.
            if (CamlHelpers.W())
            {
                CamlHelpers.dm(statement, null);
                writer.um("UsePlatformHTTPClient=true");
            }

            try
            {
                writer.C(statement.BQ("list"));

                // ContinueOnError is written inside the same try as list selection, so a failure
                // here is logged and wrapped the same way.
                if (!CamlHelpers.kn(statement.BQ("continueonerror")))
                {
                    writer.um("ContinueOnError=" + statement.BQ("continueonerror"));
                }

            }
            catch (Exception ex)
            {
                SharePointConnectionBuilder.LogAuthenticationFailure(statement, writer, ex);
                throw new ActivityException(ex);
            }
           
            // This check runs after list selection and before any row is built. The itemcount
            // branch never reads name or value, but it still fails when their counts differ.
            int nameLength = statement.BS("name");
            int valueLength = statement.BS("value");

            if (nameLength != valueLength)
            {
                throw ErrorFactory.D("SharePoint Exception", "Your parameter names and values must contain the same number of entries.", new object[0]);
            }

            try
            {
                // Subfolder is written before any row is built, in both branches.
                if (!CamlHelpers.kn(statement.BQ("subfolder")))
                {
                    writer.um("Subfolder=" + statement.BQ("subfolder"));
                }

                if (!CamlHelpers.kn(statement.BQ("itemcount")))
                {
                    // The int from CamlHelpers.kQ sets how many rows are built; each row i gets
                    // writer.j(), then writer.O with the fieldname count.
                    int batchcount = CamlHelpers.kQ(statement.BQ("itemcount"));

                    for (int i = 0; i < batchcount; i++)
                    {
                        writer.j();
                        writer.O(i, statement.BS("fieldname"));

                        // The inner loop is bounded by writer.T(i), read back from the writer.
                        for (int j = 0; j < writer.T(i); j++)
                        {
                            writer.v(i, j);
                            string temp = statement.Kl("fieldname", j);
                            writer.e(i, temp);
                            // The value is looked up under the key from writer.s(i) at index i,
                            // the row index, while fieldname and format are read at j, the field
                            // index.
                            string temp2 = statement.Kl(writer.s(i), i);
                           
                            // CamlHelpers.MU is applied only when kn is false; otherwise the value
                            // becomes an empty string.
                            temp2 = (!CamlHelpers.kn(temp2) ? CamlHelpers.MU(temp2) : "");

                            // Format matching ignores case. 'DateTime' converts a value only when
                            // kn is false for it, while 'Boolean' always yields '1' or '0' from
                            // CamlHelpers.W(value, false). Any other format, including the schema
                            // default 'String', leaves the value unchanged.
                            string format = statement.Kl("format", j);
                            if (!CamlHelpers.kn(format))
                            {
                                format = format.ToLower();
                                if (format.Equals("datetime") && !CamlHelpers.kn(temp2))
                                {
                                    temp2 = SharePointConnectionBuilder.ToIsoDateString(temp2);
                                }
                                else if (format.Equals("boolean"))
                                {
                                    temp2 = CamlHelpers.W(temp2, false) ? "1" : "0";
                                }

                            }


                            writer.q(i, temp2);
                        }


                    }

                }
                else
                {
                    writer.j();
                    int order = writer.I() - 1; //starting appended items at the zero index when there are not previous items in the view yet
                    writer.O(order, valueLength);

                    // name, value and format are read at the same index i, so the ith format
                    // applies to the ith value and the ith column name.
                    for (int i = 0; i < valueLength; i++)
                    {
                        // Unlike the itemcount branch, MU is applied here without a kn check on
                        // the value.
                        string fieldValue = CamlHelpers.MU(statement.Kl("value", i));
                        string format = statement.Kl("format", i);
                        if (!CamlHelpers.kn(format))
                        {
                            format = format.ToLower();
                            if (format.Equals("datetime") && !CamlHelpers.kn(fieldValue))
                            {
                                fieldValue = SharePointConnectionBuilder.ToIsoDateString(fieldValue);
                            }
                            else if (format.Equals("boolean"))
                            {
                                fieldValue = CamlHelpers.W(fieldValue, false) ? "1" : "0";
                            }

                        }


                        writer.v(order, i);
                        writer.e(order, statement.Kl("name", i));
                        writer.q(order, fieldValue);
                    }
                }

                // Written after all rows are filled and just before writer.b() runs.
                writer.um("ReturnItems=True");

                writer.b();

            }
            catch (ProviderException err)
            {
                SharePointConnectionBuilder.LogAuthenticationFailure(statement, writer, err);

                // Read the negations as: rethrow unless the itemcount branch was used and err.y()
                // returned 909. In that single case the error is logged and execution continues to
                // the outputs.
                if (!(!CamlHelpers.kn(statement.BQ("itemcount")) && err.y() == 909))
                {
                    throw new ActivityException(err);
                }
            }

            SharePointConnectionBuilder.LogAuthenticationDetails(statement, writer);
            // The itemcount branch outputs the whole SOAPResponse and calls Bt. The default branch
            // outputs writer.W(0, "ows_ID") as id, sets result to true and records a success
            // message naming the list.
            if (!CamlHelpers.kn(statement.BQ("itemcount")))
            {

                statement.Kx("soapresponse", writer.um("SOAPResponse"));
                statement.Bt();
            }
            else
            {
                statement.Kx("id", writer.W(0, "ows_ID"));
                statement.Kx("result", "true");
                statement.Kd("Successfully added items to " + statement.BQ("list"));

            }

        }

        /// <summary>
        /// Gives the schema
        /// </summary>
        public string Describe()
        {
            // name#, value# and format# are indexed inputs that match the per-index reads in
            // Execute; format defaults to String, which neither conversion touches.
            string schema = "<mirorel:info desc='Adds an item to a list on a SharePoint site.'>" 
                + RequestTemplates.k(SharePointConnectionBuilder.ProviderShortName)
                + SharePointConnectionBuilder.AllInputDefinitions
                + SharePointConnectionBuilder.ListInputDefinition
                + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
                + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
                + "<input name=name#              desc='The names of the columns to add to the list item.' />"
                + "<input name=value#             desc='The values of the columns to add to the list item.' />"
                + "<input name=format#            desc='The format of the field.' def='String'/>"
                + "<input name=subfolder          desc='The subfolder url of the specified list. This must contain the path to the folder which will include the List value. For instance \"/Lists/List1/SubFolder1\".'/>"
                + "<output name=id                desc='ID of the item added.' />"
                + "<output name=result            desc='Boolean value indicating whether the operation was successful.' />"
                + "</mirorel:info>";
            return schema;
        }

        #region Not Implemented Methods

        public void OnStatus(string valOf)
        {
        }

        public void OnCount(int attribIndex, string attribName)
        {
        }

        public void OnResponse(int childIndex, string attribName, string attribOp, string attribValue)
        {
        }

        /// <summary>
        /// The request bytes and the current handled[0] go to FileUploadHelper.X, whose return
        /// value replaces handled[0].
        /// </summary>
        public void OnChunk(byte[] soapReq, string list, string id, string actionHeader, bool[] handled)
        {
            try
            {
                handled[0] = FileUploadHelper.X(this.statement, soapReq, handled[0]);
            }
            catch (Exception)
            {

            }

        }

        public void OnFinish(string url)
        {
        }

        #endregion

    }
}
