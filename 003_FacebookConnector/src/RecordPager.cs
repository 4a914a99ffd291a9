/*
 * Abstract base that turns a list of Facebook result records into output rows, one page at a time.
 * Initialize (which Start calls with config true) stores the action context, reads the connection
 * and query items from its "language.service" entry, and then derives the search terms, target and
 * defaults. LoadRowLimit, FetchRows and BuildPage all depend on those fields, so Initialize must
 * run first. BuildPage walks Records, filters each record by comparing its time against the from
 * and to dates, and copies each column's internal value into its column name. It then builds an
 * output row and stores a "rows@next" token that AddNextPageUrl and later BuildPage calls read
 * back.
 */
namespace FacebookConnector {
	using System;
	using System.Data.CData.Facebook;
	using System.Resources;
	using System.Security.Permissions;
	using cdata.util;
	using CIX = cdata.util.Conversions;
	
	using CURI = cdata.util.URI;
	
	using FileHelper = cdata.util.FileIO;
	
	using CString = cdata.util.Strings;
	
	using cdata.driver;
	
	internal abstract class RecordPager {
		
		
		#region PROCEDURE
		
		protected internal void Start(ActionContext qC) {
			Initialize(qC, true);
		}
		
		protected internal void Initialize(ActionContext qC, bool config) {
			this.Request = qC;
			ServiceContext ls = (ServiceContext)(this.Request.BS("language.service"));
			this.Connection = ls.BH("_connection");
			this.Query = ls.BH("_query");
			// QueryParams is kept once set, so a second Initialize reuses it instead of taking a
			// new one from the context.
			if ((null == this.QueryParams)) {
				this.QueryParams = qC.Fd();
			}
			StringHelper.Dj(qC.FH(), QueryParams, false);
			RequestDefaults.ApplyDefaults(qC, this.Connection, QueryParams, config);
			this.SearchTerms = RequestDefaults.GetSearchTerms(Request, this.Connection);
			this.TargetValue = RequestDefaults.GetTarget(Request, this.Connection);
		}
		
		protected internal void AddNextPageUrl(ColumnInfo resps) {
			// The token written at the end of BuildPage has the form next-page value, a "|", then
			// the running row count. Index 0 of DO's result on that separator is used here, and
			// index 1 is used in BuildPage.
			if ((false == StringHelper.Df(this.Request.Bm("rows@next")))) {
				resps.Fc("URL", StringHelper.DO(this.Request.Bm("rows@next"), "|")[0]);
			}
		}
		
		protected internal void InitializeFromRequest(IOperation instream, ColumnInfo response, IRowSink Ih) {
			// Records is emptied and reused when it already exists. The data source call is
			// skipped if Initialize has not set Request.
			if ((null == this.Records)) {
				this.Records = new ElementList();
			}
			else {
				this.Records.Clear();
			}
			if ((null != this.Request)) {
				((IDataSource)(System.Object)(Request)).g(instream, response, Ih);
			}
		}
		
		protected internal void LoadRowLimit() {
			this.RowLimit = RequestDefaults.GetDefaultLimit(this.Connection);
			// A Limit on the query replaces the connection's default. A RowLimit of 0 means
			// BuildPage applies no cap.
			if ((false == StringHelper.Df(this.Query.FP("Limit")))) {
				this.RowLimit = StringHelper.DX(this.Query.FP("Limit"));
			}
		}
		
		public void FetchRows() {
			// The connection object and the table name go into QueryParams before the column
			// lookup. The result is then copied element by element into a new Columns array.
			this.QueryParams.Fc(ProviderConnection.ConnectionObjectKey, this.Connection.FP(ProviderConnection.ConnectionObjectKey));
			this.QueryParams.Fc("query:table", this.Query.FP("Table"));
			ColumnInfo[] colsArr = ((IDataSource)(System.Object)(Request)).Bg(new ProviderKeyHolder(), QueryParams);
			this.Columns = new ColumnInfo[colsArr.Length];
			for (int i = 0; (i < colsArr.Length); i++) {
				this.Columns[i] = colsArr[i];
			}
		}
		
		protected internal void CopyWritableColumns() {
			for (int m_i = 0; (m_i < this.Columns.Length); m_i++) {
				ColumnInfo oCol = this.Columns[m_i];
				bool isRO = StringHelper.Dh(oCol.FP("IsReadOnly"), false);
				// Read-only columns are never copied, and neither are columns named target,
				// accountid or id, compared case-insensitively.
				if ((isRO || (oCol.FP("ColumnName").ToLower().Equals("target") || (oCol.FP("ColumnName").ToLower().Equals("accountid") || oCol.FP("ColumnName").ToLower().Equals("id"))))) {
					continue;
				}
				// Only columns that have a value under their own name in QueryParams are copied.
				// Every copy uses the same three "#" keys.
				if ((null != this.QueryParams.FP(oCol.FP("ColumnName")))) {
					this.QueryParams.Fc("FieldName#", oCol.FP("other:internalcolumnname"));
					this.QueryParams.Fc("FieldType#", oCol.FP("DataType"));
					this.QueryParams.Fc("Fieldvalue#", this.QueryParams.FP(oCol.FP("ColumnName")));
				}
			}
		}
		
		public void BuildPage() {
			int resRowsCnt = 0;
			// The count resumes from the token so that RowLimit holds across pages. For example, a
			// token ending in "|25" starts the count at 25. int.Parse throws if that part is not a
			// number.
			if ((false == StringHelper.Df(this.Request.Bm("rows@next")))) {
				resRowsCnt = int.Parse(StringHelper.DO(this.Request.Bm("rows@next"), "|")[1]);
			}
			FacebookDate today = new FacebookDate();
			// For each bound, the request's value takes precedence over QueryParams.
			System.String fromdatetime = (Request.Bm("fromdatetime") == null ? QueryParams.FP("fromdatetime") : Request.Bm("fromdatetime"));
			System.String todatetime = (Request.Bm("todatetime") == null ? QueryParams.FP("todatetime") : Request.Bm("todatetime"));
			FacebookDate fromdatetimedate = null;
			FacebookDate todatetimedate = null;
			if ((false == StringHelper.Df(fromdatetime))) {
				fromdatetimedate = today.D(fromdatetime);
			}
			if ((false == StringHelper.Df(todatetime))) {
				todatetimedate = today.D(todatetime);
			}
			string[] sInfoG = new System.String[1] {
            	""};
			if ((null != this.Filter)) {
				sInfoG = this.Filter.FQ();
			}
			for (int i = 0; (i < this.Records.y()); i++) {
				ResultRow jsObj = (ResultRow)(System.Object)(this.Records.X(i));
				string stat_time = jsObj.N("created_time");
				// updated_time is used only when created_time fails Df's test. A record with
				// neither time skips both date checks.
				if (StringHelper.Df(stat_time)) {
					stat_time = jsObj.N("updated_time");
				}
				if ((false == StringHelper.Df(stat_time))) {
					if ((null != fromdatetimedate) && (null != stat_time)) {
						FacebookDate statdt = today.D(stat_time);
						// A record is skipped when the from date compares above its time.
						if (fromdatetimedate.SY(statdt) > 0) {
							continue;
						}
					}
					if ((null != todatetimedate) && (null != stat_time)) {
						FacebookDate statdt = today.D(stat_time);
						// A record is also skipped when the to date compares at or below its time.
						if (todatetimedate.SY(statdt) <= 0) {
							continue;
						}
					}
				}
				for (int cIdx = 0; (cIdx < this.Columns.Length); cIdx++) {
					ColumnInfo sCol = this.Columns[cIdx];
					string oIsname = sCol.FP("other:internalcolumnname");
					if ((false == StringHelper.Df(oIsname))) {
						string val = jsObj.N(oIsname);
						string type = sCol.FP("DataType").ToLower();
						// Date and datetime values also need DV to pass. Time columns are
						// converted without that check, and 0 is passed to Z.
						if (((type.Equals("datetime") || type.Equals("date")) && (false == StringHelper.Df(val)) && StringHelper.DV(val))) {
							FacebookDate dt = FacebookDate.SW(StringHelper.Z(val, 0L));
							val = (dt.D() + (" " + dt.U()));
						}
						else if (type.Equals("time")) {
							FacebookDate dt = FacebookDate.SW(StringHelper.Z(val, 0L));
							val = dt.SB(qy.Mbb);
						}
						jsObj.Bz(sCol.FP("ColumnName"), val);
					}
				}
				// The filter entries are copied into the request again for every record that is
				// kept.
				if ((null != this.Filter)) {
					// While exists other filter handle
					for (int inIdx = 0; (inIdx < sInfoG.Length); inIdx++) {
						this.Request.Ba(sInfoG[inIdx], this.Filter.FP(sInfoG[inIdx]));
					}
				}
				if ((false == StringHelper.Df(this.TargetValue))) {
					jsObj.Bz("target", this.TargetValue);
				}
				if ((false == StringHelper.Df(this.SearchTerms))) {
					jsObj.Bz("searchterms", this.SearchTerms);
				}
				ResultRow iRow = ((RecordWrapper)(System.Object)(this.Request.Fc())).t();
				iRow.SS(jsObj.i());
				resRowsCnt++;
				// The token is refreshed only while the limit leaves room. With RowLimit 25 and
				// resRowsCnt 25, 25 minus 25 is 0, so no token is written and the loop breaks
				// below.
				if ((false == StringHelper.Df(iRow.k("Nextpage", 1)))) {
					bool next = true;
					if (this.RowLimit > 0) {
						if ((this.RowLimit - resRowsCnt) <= 0) {
							next = false;
						}
					}
					if (next) {
						this.Request.Ba("rows@next", (("" + iRow.k("Nextpage", 1)) + ("|" + resRowsCnt)));
					}
				}
				this.Request.Fl();
				if ((resRowsCnt >= this.RowLimit) && this.RowLimit > 0) {
					break;
				}
			}
		}

		public static void CopyRequestParameters(ColumnInfo sCf, ActionContext qC) {
			// Each option name that has a value in the context is copied into sCf under the same
			// key.
			for (int i = 0; (i < OptionNames.Length); i++) {
				string ky = OptionNames[i];
				if ((false == StringHelper.Df(qC.Bm(ky)))) {
					sCf.Fc(ky, qC.Bm(ky));
				}
			}
		}
		#endregion

		
		#region FIELD
		protected internal ElementList Records = new ElementList();
		
		protected internal ColumnInfo[] Columns = new ColumnInfo[0];
		
		protected internal ActionContext Request = null;
		
		protected internal ColumnInfo QueryParams = null;
		
		protected internal ColumnInfo Connection = null;
		
		protected internal ColumnInfo Query = null;
		
		protected internal ColumnInfo Filter = null;
		
		protected internal IOperation Source = null;
		
		protected internal System.String TargetValue = "";
		
		protected internal System.String SearchTerms = "";
		
		protected internal int RowLimit = 0;
		
		/// <summary>
		/// These are the nine request keys that CopyRequestParameters carries over.
		/// </summary>
		protected internal static System.String[] OptionNames = new System.String[9] {
            "Target", "Period", "FromDateTime", "ToDateTime", "offset", "Mailbox", "Distance", "TaggedUser", "LocationUser"};
		#endregion

		
		#region INNER_CLASS
		#endregion

		#region aux

        protected RecordPager()
        {
        }

        #endregion
    }
}
