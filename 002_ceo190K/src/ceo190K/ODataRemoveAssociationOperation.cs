namespace ceo190K {
	using System;
	using EvdeFen.Sql;
	internal class ODataRemoveAssociationOperation : ODataRequestBuilder, IOperation, IItemSink {
		public void Run(OperationContext context) {
			this.L(context);
			this.A(context);
		}
		public void A(OperationContext context) {
			string fromTable = dcy.GetInput("fromtable");
			ColumnInfo[] columns = QueryHelpers.GetColumns((IDataConnection)ddd, fromTable);
			string fromKeyType = "";
			string toKeyType = "";
			string refTable = "";
			string navProperty = context.GetInput("tonavigationproperty");
			bool isCollection = false;
			string refSetUrl, fromSetUrl;
			bool convertToGmt;
			double version;
			bool check;
			for (int index = 0; index < columns.Length; index++) {
				check = !columns[index].GetIsKey();
				if (!check) {
					fromKeyType = columns[index].GetExtraInfo("other:internaldatatype");
				}
				else {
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

			check = !AL.IsNullOrEmpty(X);
			if (!check) {
				X = w.GetAttribute("url");
			}

			refSetUrl = ODataRequestBuilder.A(X, refTable, context, dfp);
			fromSetUrl = ODataRequestBuilder.A(X, fromTable, context, dfp);
			check = AL.IsNullOrEmpty(refTable);
			if (!check) {
				columns = QueryHelpers.GetColumns((IDataConnection)ddd, refTable);
				for (int index = 0; index < columns.Length; index++) {
					check = !columns[index].GetIsKey();
					if (!check) {
						toKeyType = columns[index].GetExtraInfo("other:internaldatatype");
						break;
					}
				}
			}

			convertToGmt = ddd.BoolProperty("convertdatetimetogmt", false) ? ddd.BoolProperty("convertdatetimetogmt", false) : ddd.BoolProperty("ConvertToGMT", false);
			version = W();
			w.SetAttribute("odataversion", W().ToString().Replace(',', '.'));
			T(w, QueryHelpers.FindTable(context, fromTable, false));
			w.SetAttribute("sourceid", fromSetUrl + "(" + ODataLiterals.H(fromKeyType, context.GetInput("fromid"), version, "", convertToGmt, f(), I(), this.Q(), "", true) + ")/");
			w.SetAttribute("destinationentityset", navProperty);
			check = !isCollection || !(version < 4d);
			if (!check) {
				w.SetAttribute("destinationid", navProperty + "(" + ODataLiterals.H(toKeyType, context.GetInput("toid"), version, "", convertToGmt, f(), I(), this.Q(), "", true) + ")");
			}
			else {
				check = !isCollection || !(version >= 4d);
				if (!check) {
					w.SetAttribute("destinationid", refSetUrl + "(" + ODataLiterals.H(toKeyType, context.GetInput("toid"), version, "", convertToGmt, f(), I(), this.Q(), "", true) + ")/");
				}
				else {
					check = isCollection || !(version <= 3d);
					if (!check) {
						w.SetAttribute("destinationid", navProperty);
					}
				}
			}

			context.Run((IOperation)new ODataDeleteLinkOperation(), w, (IItemSink)this);
		}
		public string Describe() {
			return "";
		}
		public void Receive(OperationItem response) {
			dcy.Publish();
		}
		protected internal bool dfp = false;
	}
}
