/*
 * Removes an association between two OData entities by turning table metadata and input ids into a
 * source address and a destination, then running a delete-link operation. Run initializes the
 * builder and then calls A. A reads the source table's key type and the navigation column named by
 * "tonavigationproperty", then reads the key type of the referenced table. It sets the results as
 * attributes on Input and runs ODataDeleteLinkOperation with this object as the item sink, so
 * Receive publishes the context for each returned item.
 */
namespace ceo190K {
	using System;
	using EvdeFen.Sql;
	internal class ODataRemoveAssociationOperation : ODataRequestBuilder, IOperation, IItemSink {
		public void Run(OperationContext context) {
			this.Initialize(context);
			this.A(context);
		}
		public void A(OperationContext context) {
			string fromTable = Context.GetInput("fromtable");
			ColumnInfo[] columns = QueryHelpers.GetColumns((IDataConnection)Connection, fromTable);
			string fromKeyType = "";
			string toKeyType = "";
			string refTable = "";
			string navProperty = context.GetInput("tonavigationproperty");
			bool isCollection = false;
			string refSetUrl, fromSetUrl;
			bool convertToGmt;
			double version;
			bool check;
			// With several key columns, the type of the last one scanned is kept.
			for (int index = 0; index < columns.Length; index++) {
				check = !columns[index].GetIsKey();
				if (!check) {
					fromKeyType = columns[index].GetExtraInfo("other:internaldatatype");
				}
				else {
					// A column matches only when it is a navigation column whose internal name
					// equals navProperty ignoring case. A later match overwrites refTable and
					// isCollection.
					check = !AL.ParseBool(columns[index].GetExtraInfo("other:isnavigation"), false) || !AL.EqualsIgnoreCase(columns[index].GetExtraInfo("other:internalcolumnname"), navProperty);
					if (!check) {
						refTable = columns[index].GetExtraInfo("other:navgationreftable");
						isCollection = AL.ParseBool(columns[index].GetExtraInfo("other:naviscollection"), false);
					}
				}
			}

			check = !AL.IsNullOrEmpty(refTable);
			if (!check) {
				throw new OperationException("500", "Unable to remove an association on [" + navProperty + "]. Could not identify a matching EntitySet to reference the existing entity from.");
			}

			check = !AL.IsNullOrEmpty(ServiceUrl);
			if (!check) {
				ServiceUrl = Input.GetAttribute("url");
			}

			refSetUrl = ODataRequestBuilder.A(ServiceUrl, refTable, context, dfp);
			fromSetUrl = ODataRequestBuilder.A(ServiceUrl, fromTable, context, dfp);
			check = AL.IsNullOrEmpty(refTable);
			if (!check) {
				columns = QueryHelpers.GetColumns((IDataConnection)Connection, refTable);
				// Only the first key column of the referenced table sets toKeyType, because the
				// loop breaks there.
				for (int index = 0; index < columns.Length; index++) {
					check = !columns[index].GetIsKey();
					if (!check) {
						toKeyType = columns[index].GetExtraInfo("other:internaldatatype");
						break;
					}
				}
			}

			// The result is true when either setting is true. "ConvertToGMT" is read only when
			// "convertdatetimetogmt" is false.
			convertToGmt = Connection.BoolProperty("convertdatetimetogmt", false) ? Connection.BoolProperty("convertdatetimetogmt", false) : Connection.BoolProperty("ConvertToGMT", false);
			version = ODataVersionNumber();
			// Commas become dots, so a version written as "3,5" under a comma-decimal culture is
			// sent as "3.5".
			Input.SetAttribute("odataversion", ODataVersionNumber().ToString().Replace(',', '.'));
			SetFormat(Input, QueryHelpers.FindTable(context, fromTable, false));
			Input.SetAttribute("sourceid", fromSetUrl + "(" + ODataLiterals.H(fromKeyType, context.GetInput("fromid"), version, "", convertToGmt, DateFormat(), DateTimeFormat(), this.DateTimeOffsetFormat(), "", true) + ")/");
			Input.SetAttribute("destinationentityset", navProperty);
			// A collection below version 4 gives navProperty(key), and a collection at 4 or above
			// gives the referenced set url(key)/. A single-valued navigation at 3 or below gives
			// navProperty alone, and above 3 no destinationid is set.
			check = !isCollection || !(version < 4d);
			if (!check) {
				Input.SetAttribute("destinationid", navProperty + "(" + ODataLiterals.H(toKeyType, context.GetInput("toid"), version, "", convertToGmt, DateFormat(), DateTimeFormat(), this.DateTimeOffsetFormat(), "", true) + ")");
			}
			else {
				check = !isCollection || !(version >= 4d);
				if (!check) {
					Input.SetAttribute("destinationid", refSetUrl + "(" + ODataLiterals.H(toKeyType, context.GetInput("toid"), version, "", convertToGmt, DateFormat(), DateTimeFormat(), this.DateTimeOffsetFormat(), "", true) + ")/");
				}
				else {
					check = isCollection || !(version <= 3d);
					if (!check) {
						Input.SetAttribute("destinationid", navProperty);
					}
				}
			}

			context.Run(new ODataDeleteLinkOperation(), Input, this);
		}
		public string Describe() {
			return "";
		}
		public void Receive(OperationItem response) {
			Context.Publish();
		}
		protected internal bool dfp = false;
	}
}
