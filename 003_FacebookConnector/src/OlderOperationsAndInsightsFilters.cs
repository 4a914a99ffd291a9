/*
 * Implements a Facebook delete operation, a resolver that finds a page's access token by paging
 * through the account's pages, an insights filter builder that turns a parsed query's select list,
 * where tree and order-by into request fragments, a factory for the builder's provider, and two
 * OAuth operations. Each operation follows the same pattern: Describe returns an XML description
 * of its inputs and outputs, and Execute fills QueryParams, calls Start or Initialize, then hands
 * a source object and QueryParams on for the request. The filter classes are layered: the factory
 * creates InsightsFilterProvider, which forwards every call to one InsightsFilterBuilder, which
 * falls back to InsightsFilterBase for any value it leaves empty. The token resolver temporarily
 * rewrites three connection parameters and records the token it finds, with an expiry, on the
 * connection record.
 */
using System;
using System.Data.Common;
using System.Data.SqlTypes;
using System.Text.RegularExpressions;

namespace FacebookConnector
{
	#region DeleteOperation

	/// <summary>
	/// Deletes one Facebook entity by ID. It also acts as the row sink, so rows the delete returns
	/// come back through AddResult into Records.
	/// </summary>
	class DeleteOperation : RecordPager, IOperation, IRowSink {

		/// <summary>
		/// Builds the XML description that lists the single Id input and the returned outputs,
		/// which are an id plus any other values.
		/// </summary>
		public string Describe() {
			StringAppender info = new StringAppender();

			info.Fg("<mirorel:info                     desc='Performs a Facebook delete.'>");
			info.Fg("<input name='Id'      desc='The ID of the entity to delete from Facebook.' />");
			info.Fg("<output name='id'             desc='Id of the returned entity.' />");
			info.Fg("<output name='*'              desc='Entities may be returned with many values.' />");
			info.Fg("</mirorel:info>");

			return info.ToString();
		}

		/// <summary>
		/// The order of calls matters. Start runs first because every later step reads Connection,
		/// Request or QueryParams. SelectTable must set Source before InitializeFromRequest uses
		/// it. The instance is passed as the sink, so AddResult fills Records before BuildPage runs
		/// last.
		/// </summary>
		public void Execute(ActionContext context) {

			this.Start(context);

			// The page token is applied before validation, and only when the connection asks to
			// authenticate as a page.
			if (RequestDefaults.ShouldAuthenticateAsPage(Connection)) {
				RequestDefaults.ApplyPageToken(Request, Connection, QueryParams);
			}

			FetchRows();

			// Runs after FetchRows and the optional page-token step, so those steps have finished
			// before the access-token and target checks.
			ValidateInputs();

			SelectTable();

			// The entity to delete is taken from the request's "Id" input and stored under the
			// "ID" query parameter read by the chosen source.
			QueryParams.Fc("ID", Request.Bm("Id"));

			// An HttpClientException raised by the request is caught and rethrown wrapped in a new
			// HttpClientException. Exceptions of other types pass through unchanged.
			try {
				InitializeFromRequest(Source, QueryParams, this);
			} catch (HttpClientException exc) {
				throw new HttpClientException(exc);
			}

			BuildPage();
		}

		/// <summary>
		/// targetRequired stays "" unless the request supplies a value, and the target is demanded
		/// only for the exact string "true". For example, "True" fails the case-sensitive Equals
		/// and skips the target check. The access-token check runs first, so a missing token is
		/// reported even when the target is also missing.
		/// </summary>
		private void ValidateInputs() {
			String targetRequired = "";

			if (!StringHelper.Df(Request.Bm("targetrequired"))) {
				targetRequired = Request.Bm("targetrequired");
			}

			if (StringHelper.Df(RequestDefaults.GetAccessToken(Connection))) {
				throw ErrorMessages.CreateError("OperationException", "The OAuth Access Token must be specified to perform this operation.");
			} else if ((targetRequired.Equals("true")) && (StringHelper.Df(TargetValue))) {
				throw ErrorMessages.CreateError("OperationException", "A target must be specified to perform this operation.");
			}
		}

		/// <summary>
		/// The table name is compared after lowercasing, so "Likes" and "LIKES" both choose
		/// UnlikeTarget. Every other table name goes to DeleteEntity.
		/// </summary>
		public void SelectTable() {
			if (Query.FP("Table").ToLower().Equals("likes")) {
				Source = new UnlikeTarget();
			} else {
				Source = new DeleteEntity();
			}
		}

		/// <summary>
		/// Each sink callback casts the value through object to RecordWrapper; a value of any other
		/// type throws InvalidCastException. Rows are added to Records in the order they arrive.
		/// </summary>
		public void AddResult(ColumnInfo d) {
			ResultRow row = ((RecordWrapper)(object)d).t();
			Records.Add(row);
		}
	}

	#endregion

	#region PageTokenResolver

	/// <summary>
	/// Looks up the access token for one Facebook Page, identified by name or ID, among the pages
	/// the current account can manage.
	/// </summary>
	class PageTokenResolver
	{

		// Match a Page name or ID to its access token. A stored token is reused when available.
		public String ResolvePageAccessToken(ActionContext context, ColumnInfo connectionParams, String pageId) {

			// The connection record comes from the "language.service" object in the context. The
			// resolved token and its expiry are written to it, and a stored token is read back
			// from it.
			ServiceContext connObj = (ServiceContext)context.BS("language.service");

			ColumnInfo conn = connObj.BH("_connection");

			String _persist_page_access_token;

			// A stored token is reused only when it is present and the page-token state reads
			// "new". Any other case queries the accounts relation again.
			if (!StringHelper.Df(conn.FP("_persist_page_access_token")) && RequestDefaults.GetPageTokenState(conn).Equals("new")) {
				_persist_page_access_token = conn.FP("_persist_page_access_token");
			} else {
				String pageTok = "";

				// RelationType, Target and URL are borrowed to query the accounts relation, so
				// their values are saved here and put back once the pages are read.
				String oldRType = connectionParams.FP("RelationType");
				String oldTarget = connectionParams.FP("Target");
				String oldUrl = connectionParams.FP("URL");

				connectionParams.Fc("RelationType", "accounts");
				connectionParams.Fc("Target", "me");

				// Get all pages and tokens.
				ColumnInfo[] pages = ((IDataSource)(object)context).Bg(new RelationSearch(), connectionParams);

				// Names are lowercased before comparison, but ids are compared exactly as returned
				// against the lowercased pageId. So "My Page" matches a page named "my page".
				String pageIdJ = pageId.ToLower();

				bool getPages = true;

				// Each pass scans one batch of pages in full. A later match in the same batch
				// overwrites an earlier one, and the last non-empty Nextpage in the batch becomes
				// the URL for the next request.
				while (getPages) {
					String next = "";

					for (int i = 0; i < pages.Length; i++) {
						ColumnInfo page = pages[i];

						String name = page.FP("name");

						if (!StringHelper.Df(name)) {
							name = name.ToLower();
						}

						String id = page.FP("id");

						if (pageIdJ.Equals(id) || pageIdJ.Equals(name)) {

							// The expiry is stored as whole minutes since the Unix epoch, taken
							// two hours after now. For example, one hour after the epoch gives 60
							// + 120 = 180.
							DateTime nowUTC = DateTime.UtcNow;
							// Give a 2 hour leeway
							nowUTC = nowUTC.AddHours(2.0);

							TimeSpan epoch = nowUTC.Subtract(new DateTime(1970, 1, 1));

							long expIn = (long) epoch.TotalMinutes;

							pageTok = page.FP("access_token");

							// Both values are written to the connection record, which is where the
							// reuse branch above reads a stored token from.
							conn.Fc("_persist_page_access_token_expires", "" + expIn);
							conn.Fc("_persist_page_access_token", pageTok);
						}

						if (!StringHelper.Df(page.FP("Nextpage"))) {
							next = (page.FP("Nextpage"));
						}
					}

					// Paging stops once a batch has no next-page link or a token has been found.
					// Otherwise the same relation search is rerun against the next-page URL.
					if (next.Equals("") || !StringHelper.Df(pageTok)) {
						getPages = false;
					} else {
						connectionParams.Fc("URL", next);
						pages = ((IDataSource)(object)context).Bg(new RelationSearch(), connectionParams);
					}
				}

				// The three borrowed parameters are restored on both the found and not-found
				// paths, before the check that throws.
				connectionParams.Fc("Target", oldTarget);
				connectionParams.Fc("RelationType", oldRType);
				connectionParams.Fc("URL", oldUrl);
				// When no page matched, this throws after the borrowed parameters are restored.
				if (StringHelper.Df(pageTok)) {
					throw ErrorMessages.CreateError("ExtraActionsException", string.Format("Unable to authenticate as {0}. It is not authorized for use by the current account or Facebook app.", pageId));
				}

				_persist_page_access_token = pageTok;
			}

			return _persist_page_access_token;
		}
	}

	#endregion

	#region InsightsFilterProvider

	/// <summary>
	/// A provider that forwards both the name list and value lookups to one InsightsFilterBuilder.
	/// </summary>
	class InsightsFilterProvider : FilterProviderBase
	{

		// Return the list of available possible columns per table for pseudocolumns.
		public override ColumnList<string> GetFilterNames() {
			// Returns whatever list the builder produces, which is the base names plus the eight
			// names the builder adds.
			ColumnList<string> _pseudoColumns = filterBuilder.GetFilterNames();
			return _pseudoColumns;
		}

		// For a given column of a specific table, return the string description.
		public override string GetFilterValue(string key, ResultGroup dataRow) {

			// The lookup is forwarded as-is, including the builder's fallback to the base class
			// for empty results.
			string val = filterBuilder.GetFilterValue(key, dataRow);

			return val;
		}

		/// <summary>
		/// Created with the provider, so every call on one provider instance goes to the same
		/// builder.
		/// </summary>
		private InsightsFilterBuilder filterBuilder = new InsightsFilterBuilder();

	}

	#endregion

	#region InsightsFilterBuilder

	/// <summary>
	/// Adds Facebook-specific pseudocolumn values that are derived from the parsed query: time
	/// bounds, a select-field list, a sort suffix and a report filter list. Any name it resolves to
	/// null or empty falls back to InsightsFilterBase.
	/// </summary>
	class InsightsFilterBuilder : InsightsFilterBase
	{

		/// <summary>
		/// Extends the list returned by base.GetFilterNames with eight names. FBReportFilter is not
		/// added here, although ResolveFilter still answers it.
		/// </summary>
		public override ColumnList<string> GetFilterNames() {

			ColumnList<string> names = base.GetFilterNames();

			names.Add("FBStartUpdatedTime");
			names.Add("FBEndUpdatedTime");
			names.Add("FBStartCreatedTime");
			names.Add("FBEndCreatedTime");
			names.Add("FBStartEventTime");
			names.Add("FBEndEventTime");
			names.Add("FBSelect");
			names.Add("FBReportOrderBy");

			return names;
		}

		/// <summary>
		/// An empty result also falls back. For example, FBSelect on "SELECT * FROM adinsights"
		/// resolves to "", so base.GetFilterValue decides the final value.
		/// </summary>
		public override string GetFilterValue(string name, ResultGroup group) {

			String toret = ResolveFilter(name, group);

			if (toret == null || toret.Length <= 0) {
				toret = base.GetFilterValue(name, group);
			}

			return toret;
		}

		/// <summary>
		/// The six time names each walk the where tree (Query.q().afg) and keep the first matching
		/// comparison value. They return "" when Query, q() or the tree is null. Unknown names also
		/// return "".
		/// </summary>
		private String ResolveFilter(string name, ResultGroup group) {
			String toret;

			// The six time names and FBSelect are matched case-insensitively. FBReportOrderBy and
			// FBReportFilter use plain Equals, so they must match in exact case.
			if (StringOps.EqualsIgnoreCase(name, "FBStartUpdatedTime")) {
				StringAppender value = new StringAppender();

				if ((group.Query != null && group.Query.q() != null && group.Query.q().afg != null)) {
					AppendStartUpdatedTime(group.Query.q().afg, value, group.Resolvers);
				}

				toret = value.ToString();
			} else if (StringOps.EqualsIgnoreCase(name, "FBEndUpdatedTime")) {
				StringAppender value = new StringAppender();

				if ((group.Query != null && group.Query.q() != null && group.Query.q().afg != null)) {
					AppendEndUpdatedTime(group.Query.q().afg, value, group.Resolvers);
				}

				toret = value.ToString();
			} else if (StringOps.EqualsIgnoreCase(name, "FBStartCreatedTime")) {
				StringAppender value = new StringAppender();

				if ((group.Query != null && group.Query.q() != null && group.Query.q().afg != null)) {
					AppendStartCreatedTime(group.Query.q().afg, value, group.Resolvers);
				}

				toret = value.ToString();
			} else if (StringOps.EqualsIgnoreCase(name, "FBEndCreatedTime")) {
				StringAppender value = new StringAppender();

				if ((group.Query != null && group.Query.q() != null && group.Query.q().afg != null)) {
					AppendEndCreatedTime(group.Query.q().afg, value, group.Resolvers);
				}
				toret = value.ToString();
			} else if (StringOps.EqualsIgnoreCase(name, "FBStartEventTime")) {
				StringAppender value = new StringAppender();

				if ((group.Query != null && group.Query.q() != null && group.Query.q().afg != null)) {
					AppendStartEventTime(group.Query.q().afg, value, group.Resolvers);
				}

				toret = value.ToString();
			} else if (StringOps.EqualsIgnoreCase(name, "FBEndEventTime")) {
				StringAppender value = new StringAppender();

				if ((group.Query != null && group.Query.q() != null && group.Query.q().afg != null)) {
					AppendEndEventTime(group.Query.q().afg, value, group.Resolvers);
				}

				toret = value.ToString();
			} else if (StringOps.EqualsIgnoreCase(name, "FBSelect")) {
				// redo starts true. A "wall" table turns it off, and it comes back on only when
				// the where tree compares target or searchterms. A lone "*" on "adinsights" always
				// turns it off. The field list is built only while redo is true.
				ColumnList<ColumnInfo> columns = group.Records;
				StringAppender value = new StringAppender();

				bool redo = true;

				if ("wall".Equals((group.Query.D.aff).ToLower())) {
					redo = false;
				}

				if (!redo && (group.Query.q() != null && group.Query.q().afg != null)) {
					redo = HasTargetFilter(group.Query.q().afg);
				}

				if (group.Query.q().K.i() == 1 && group.Query.q().K.i(0).K.Equals("*") && "adinsights".Equals((group.Query.D.aff).ToLower())) {
					redo = false;
				}

				if (redo && (group.Query.q() != null && group.Query.q().K != null)) {
					AppendSelectFields(value, group.Query.q().K, columns);
				}

				toret = value.ToString();
			} else if (name.Equals("FBReportOrderBy")) {
				String toret1 = "";

				if (group.Query.q() != null && group.Query.q().G != null) {
					if (group.Query.q().G.i() > 1) {
						throw ErrorMessages.CreateError("OperationException", string.Format("You may only specify at most one column to order a report by."));
					} else if (group.Query.q().G.i() > 0) {
						ColumnInfo2 orderColumn = group.Query.q().G.i(0);

						for (int i = 0; i < group.Records.i(); i++) {
							ColumnInfo col = group.Records.i(i);

							if (col.FP("columnname").ToLower().Equals(orderColumn.agb.ToLower())) {
								if (!StringHelper.Df(col.FP("other:internalcolumnname"))) {
									toret1 = "&sort_by=" + StringHelper.Dc(col.FP("other:internalcolumnname")) + "&sort_dir=" + ((orderColumn.agc == SortOrder.Desc) ? "desc" : "asc");
								}

								break;
							}
						}
					}
				}

				toret = toret1;

			} else if (name.Equals("FBReportFilter")) {
				StringAppender filters = new StringAppender();

				if ((group.Query.q() != null && group.Query.q().afg != null)) {
					AppendReportFilter(group.Query.q().afg, group.Records, filters, group.Resolvers);
				}

				if (filters.D() > 0) {
					toret = "&filters=[" + StringHelper.Dc(filters.ToString()) + "]";
				} else {
					toret = filters.ToString();
				}
			} else {
				toret = "";
			}

			return toret;
		}

		/// <summary>
		/// Builds a comma-separated field list from each column's other:selectname. A name is split
		/// at its first '-' into a field and a subfield, so "insights-impressions" and
		/// "insights-reach" merge into "insights{impressions,reach}". A '-' at position 0 is not
		/// treated as a split point.
		/// </summary>
		private static void AppendSelectFields(StringAppender output, ColumnList<global::ColumnInfo> selected, ColumnList<ColumnInfo> columns) {
			CaseInsensitiveMap fields = new CaseInsensitiveMap();
			bool selectAll = false;

			// One "*" anywhere in the select list is enough to use every known column that has a
			// select name. The scan stops at the first "*" it finds.
			foreach (global::ColumnInfo column in selected.k()) {
				if (column.K.Equals("*")) {
					selectAll = true;
					break;
				}
			}

			if (selectAll) {
				foreach (ColumnInfo column in columns.k()) {
					if (!StringHelper.Df(column.FP("other:selectname")) && !fields.Contains(column.FP("other:selectname"))) {
						String field = column.FP("other:selectname");
						String subField = "";
						if (field.IndexOf('-') > 0) {
							subField = field.Substring(field.IndexOf('-') + 1);
							field = field.Substring(0, field.IndexOf('-'));
						}

						ElementList subFields = null;

						if (fields.ContainsKey(field)) {
							subFields = (ElementList) fields.t(field);

							if (subField.Length > 0) {
								subFields.Add(subField);
							}
						} else {
							subFields = new ElementList();

							if (subField.Length > 0) {
								subFields.Add(subField);
							}

							fields.y(field, subFields);
						}
					}
				}
			} else {

				// Plain columns are taken directly. For compound entries, only the children of
				// compound.b that are global::ColumnInfo are kept, and any other children are
				// ignored.
				ElementList selectedColumns = new ElementList();

				foreach (global::ColumnInfo column in selected.k()) {
					if (column.v == KeyKind.Column) {
						selectedColumns.Add(column);
					} else if (column.v == KeyKind.Compound) {
						CompoundNode compound = (CompoundNode)column;
						for (int i = 0; i < compound.b.y(); i++) {
							if (compound.b.V(i) is global::ColumnInfo) {
								selectedColumns.Add(compound.b.V(i));
							}
						}
					}
				}

				for (int i = 0; i < selectedColumns.y(); i++) {
					global::ColumnInfo column = ((global::ColumnInfo) selectedColumns.V(i));

					// Select names are matched to metadata by ColumnName, ignoring case. The inner
					// loop stops at the first match that has a select name; a match without one
					// lets the search continue to later columns.
					foreach (ColumnInfo info in columns.k()) {
						if (info.FP("ColumnName").ToLower().Equals(column.K.ToLower())) {
							if (!StringHelper.Df(info.FP("other:selectname")) && !fields.Contains(info.FP("other:selectname"))) {
								String field = info.FP("other:selectname");
								String subField = "";
								if (field.IndexOf('-') > 0) {
									subField = field.Substring(field.IndexOf('-') + 1);
									field = field.Substring(0, field.IndexOf('-'));
								}

								ElementList subFields = null;

								if (fields.ContainsKey(field)) {
									subFields = (ElementList) fields.t(field);
								} else {
									subFields = new ElementList();

									fields.y(field, subFields);
								}

								if (!StringHelper.Df(subField)) {
									subFields.Add(subField);
								}

								break;

							}
						}
					}
				}
			}

			// Keys come out in the order fields.C() yields them. A field with subfields is written
			// as "field{a,b}", a field without subfields as the bare name, and entries are
			// separated by ", ".
			KeyEnumerator keys = fields.C();

			while (keys.Fu()) {
				string field = (string) keys.Fm();
				string entry = field;

				ElementList subFields = (ElementList) fields.t(field);

				for (int i = 0; i < subFields.y(); i++) {
					if (i == 0) {
						entry += "{";
					} else {
						entry += ",";
					}
					entry += subFields.V(i);
				}

				if (subFields.y() > 0) {
					entry += "}";
				}

				if (output.D() > 0) {
					output.Fg(", ");
				}
				output.Fg(entry);
			}

		}

		/// <summary>
		/// Walks both children of every ColumnTree, and reports true when any leaf comparison's
		/// left name is "target" or "searchterms", ignoring case. Any node that is not a ColumnTree
		/// is cast to ComparisonNode.
		/// </summary>
		private static bool HasTargetFilter(ColumnSource2 node) {
			bool found = false;
			if (node is ColumnTree) {
				ColumnTree tree = (ColumnTree) node;
				found = HasTargetFilter(tree.V);
				if (!found) {
					found = HasTargetFilter(tree.d);
				}
			} else {
				ComparisonNode comparison = (ComparisonNode) node;
				if ("target".Equals(comparison.a.t.ToLower())) {
					found = true;
				} else if ("searchterms".Equals(comparison.a.t.ToLower())) {
					found = true;
				}
			}

			return found;
		}

		/// <summary>
		/// Looks for an updatedtime comparison using &gt; or &gt;=, and examines each node only
		/// while output.D() equals zero. A bound parameter value replaces the literal: a parameter
		/// bound to 100 writes "100". A parameter that is unbound or not found writes the
		/// comparison's own text.
		/// </summary>
		private static void AppendStartUpdatedTime(ColumnSource2 node, StringAppender output, ColumnList<ParamSpec> parameters) {

			if (output.D() == 0) {
				if (node is ColumnTree) {
					ColumnTree tree = (ColumnTree) node;

					AppendStartUpdatedTime(tree.V, output, parameters);

					AppendStartUpdatedTime(tree.d, output, parameters);

				} else {
					ComparisonNode comparison = (ComparisonNode) node;
					if (BytesUtil.b(comparison.a.t, "updatedtime")) {
						if (comparison.I.Equals(">") || comparison.I.Equals(">=")) {

							ColumnValue value = comparison.afw;
							if (comparison.afw.k() && parameters != null) {
								ParamSpec parameter = TypeMapper.k(parameters, comparison.afw.t);

								// If the parameter is bound, use it.
								if (parameter != null && parameter.g != null) {
									ValueKind kind = ValueKind.Integer;

									// Default as Integer.
									value = new ColumnValue("" + parameter.g, kind);

								}

							}

							output.Fg(value.t);
						}
					}
				}
			}
		}

		/// <summary>
		/// Matches updatedtime with &lt; or &lt;=. The output.D() check here sits only in the tree
		/// branch, so both children of one tree node are visited, even when the left child has
		/// already matched.
		/// </summary>
		private static void AppendEndUpdatedTime(ColumnSource2 node, StringAppender output, ColumnList<ParamSpec> parameters) {
			if (node is ColumnTree) {
				if (output.D() == 0) {

					ColumnTree tree = (ColumnTree) node;

					AppendEndUpdatedTime(tree.V, output, parameters);

					AppendEndUpdatedTime(tree.d, output, parameters);
				}
			} else {
				ComparisonNode comparison = (ComparisonNode) node;
				if (BytesUtil.b(comparison.a.t, "updatedtime")) {
					if (comparison.I.Equals("<") || comparison.I.Equals("<=")) {

						ColumnValue value = comparison.afw;
						if (comparison.afw.k() && parameters != null) {
							ParamSpec parameter = TypeMapper.k(parameters, comparison.afw.t);

							// If the parameter is bound, use it.
							if (parameter != null && parameter.g != null) {
								ValueKind kind = ValueKind.Integer;

								// Default as Integer.
								value = new ColumnValue("" + parameter.g, kind);

							}

						}

						output.Fg(value.t);
					}
				}
			}
		}

		/// <summary>
		/// Matches createdtime with &gt; or &gt;=, using the same first-match and parameter-binding
		/// rules as the updated-time start bound.
		/// </summary>
		private static void AppendStartCreatedTime(ColumnSource2 node, StringAppender output, ColumnList<ParamSpec> parameters) {

			if (output.D() == 0) {
				if (node is ColumnTree) {
					ColumnTree tree = (ColumnTree) node;

					AppendStartCreatedTime(tree.V, output, parameters);

					AppendStartCreatedTime(tree.d, output, parameters);
				} else {
					ComparisonNode comparison = (ComparisonNode) node;
					if (BytesUtil.b(comparison.a.t, "createdtime")) {
						if (comparison.I.Equals(">") || comparison.I.Equals(">=")) {

							ColumnValue value = comparison.afw;
							if (comparison.afw.k() && parameters != null) {
								ParamSpec parameter = TypeMapper.k(parameters, comparison.afw.t);

								// If the parameter is bound, use it.
								if (parameter != null && parameter.g != null) {
									ValueKind kind = ValueKind.Integer;

									// Default as Integer.
									value = new ColumnValue("" + parameter.g, kind);

								}

							}

							output.Fg(value.t);
						}
					}
				}
			}
		}

		/// <summary>
		/// Matches createdtime with &lt; or &lt;=, checking output.D() before every node, as the
		/// start-bound walks do.
		/// </summary>
		private static void AppendEndCreatedTime(ColumnSource2 node, StringAppender output, ColumnList<ParamSpec> parameters) {
			if (output.D() == 0) {
				if (node is ColumnTree) {
					ColumnTree tree = (ColumnTree) node;

					AppendEndCreatedTime(tree.V, output, parameters);

					AppendEndCreatedTime(tree.d, output, parameters);
				} else {
					ComparisonNode comparison = (ComparisonNode) node;
					if (BytesUtil.b(comparison.a.t, "createdtime")) {
						if (comparison.I.Equals("<") || comparison.I.Equals("<=")) {

							ColumnValue value = comparison.afw;
							if (comparison.afw.k() && parameters != null) {
								ParamSpec parameter = TypeMapper.k(parameters, comparison.afw.t);

								// If the parameter is bound, use it.
								if (parameter != null && parameter.g != null) {
									ValueKind kind = ValueKind.Integer;

									// Default as Integer.
									value = new ColumnValue("" + parameter.g, kind);

								}

							}

							output.Fg(value.t);
						}
					}
				}
			}
		}

		/// <summary>
		/// Unlike the other bounds, any comparison operator on starttime is accepted. "StartTime =
		/// 5" and "StartTime &lt; 5" both yield "5".
		/// </summary>
		private static void AppendStartEventTime(ColumnSource2 node, StringAppender output, ColumnList<ParamSpec> parameters) {
			if (output.D() == 0) {
				if (node is ColumnTree) {
					ColumnTree tree = (ColumnTree) node;

					AppendStartEventTime(tree.V, output, parameters);

					AppendStartEventTime(tree.d, output, parameters);
				} else {
					ComparisonNode comparison = (ComparisonNode) node;
					if (BytesUtil.b(comparison.a.t, "starttime")) {
							ColumnValue value = comparison.afw;
							if (comparison.afw.k() && parameters != null) {
								ParamSpec parameter = TypeMapper.k(parameters, comparison.afw.t);

								// If the parameter is bound, use it.
								if (parameter != null && parameter.g != null) {
									ValueKind kind = ValueKind.Integer;

									// Default as Integer.
									value = new ColumnValue("" + parameter.g, kind);

								}

							}

						output.Fg(value.t);

					}
				}
			}
		}

		/// <summary>
		/// Any comparison operator on endtime is accepted, with the same parameter binding as the
		/// other time walks.
		/// </summary>
		private static void AppendEndEventTime(ColumnSource2 node, StringAppender output, ColumnList<ParamSpec> parameters) {
			if (output.D() == 0) {
				if (node is ColumnTree) {
					ColumnTree tree = (ColumnTree) node;

					AppendEndEventTime(tree.V, output, parameters);

					AppendEndEventTime(tree.d, output, parameters);
				} else {
					ComparisonNode comparison = (ComparisonNode) node;
					if (BytesUtil.b(comparison.a.t, "endtime")) {
							ColumnValue value = comparison.afw;
							if (comparison.afw.k() && parameters != null) {
								ParamSpec parameter = TypeMapper.k(parameters, comparison.afw.t);

								// If the parameter is bound, use it.
								if (parameter != null && parameter.g != null) {
									ValueKind kind = ValueKind.Integer;

									// Default as Integer.
									value = new ColumnValue("" + parameter.g, kind);

								}

							}

							output.Fg(value.t);
					}
				}
			}
		}

		// Recursively evaluate the where-clause.
		private static void AppendReportFilter(ColumnSource2 node, ColumnList<ColumnInfo> columns, StringAppender filters, ColumnList<ParamSpec> parameters) {
			// Only AND-style trees are walked. An OR anywhere in the tree throws before either
			// child is visited.
			if (node is ColumnTree) {
				ColumnTree tree = (ColumnTree) node;

				if (tree.f == FilterOperator.Or) {
					throw new DateException("500", "The OR operator is not supported by Facebook.");
				}

				AppendReportFilter(tree.V, columns, filters, parameters);
				AppendReportFilter(tree.d, columns, filters, parameters);
			} else {
				ComparisonNode comparison = (ComparisonNode) node;

				ColumnValue left = comparison.a;

				ColumnValue right = comparison.afw;

				String oper = comparison.I.ToLower();

				bool isList = false;

				string filterValue = "";

				string fieldName = "";

				// The operator is lowercased first, so "LIKE" and "Not In" are accepted. "<>",
				// "not in" and "not like" are renamed to !=, not_in and not_like. Anything outside
				// =, !=, <, <=, >, >=, in and like throws.
				if (oper.Equals("<>")) {
					oper = "!=";
				} else if (oper.Equals("not in")) {
					oper = "not_in";
				} else if (oper.Equals("not like")) {
					oper = "not_like";
				} else if (!oper.Equals("=") && !oper.Equals("!=") && !oper.Equals("<")
						&& !oper.Equals("<=") && !oper.Equals(">") && !oper.Equals(">=") && !oper
						.Equals("in") && !oper.Equals("like")) {
					throw new DateException("500", ("The operator [" + comparison.I + "] is not supported."));
				}

				// Comparisons carrying afv or x are rejected, as are comparisons with no column
				// side and comparisons between two parameters.
				if (comparison.afv != null || comparison.x != null) {
					throw new DateException("500", "Functions are not currently supported in the filter.");
				}

				if (left.g != ValueKind.Column && right.g != ValueKind.Column) {
					throw new DateException("500", "At least one column must be specified in the filter.");
				}

				if (left.k() && right.k()) {
					throw new DateException("500", "Cannot compare two parameters in the filter.");
				}

				// Determine which operand is the parameter and which is the column.
				if (left.k()) {
					filterValue = TypeMapper.k(parameters, left.t).g.ToString();
					fieldName = right.t;
				} else if (right.k()) {
					filterValue = TypeMapper.k(parameters, right.t).g.ToString();
					fieldName = left.t;
				} else if (left.g == ValueKind.Column) {
					fieldName = left.t;

					// For IN and NOT IN with a value list, each item is resolved if it is a
					// parameter, passed through StringHelper.DZ, and joined as "[a,b]". An empty
					// list leaves filterValue as "".
					if (right is ValueListNode && (oper.Equals("in") || oper.Equals("not_in"))) {
						// The right operand is a list of values.
						isList = true;

						ValueListNode values = (ValueListNode) right;

						for (int i = 0; i < values.G(); i++) {
							ColumnValue item = values.X(i);

							string itemValue = "";

							if (item.k()) {
								itemValue = TypeMapper.k(parameters, item.t).g.ToString();
							} else {
								itemValue = item.t;
							}

							if (filterValue.Equals("")) {
								filterValue += "[";
							} else {
								filterValue += ",";
							}
							filterValue += StringHelper.DZ(itemValue);

						}

						if (!(filterValue.Equals(""))) {
							filterValue += "]";
						}

					}
					else {
						filterValue = right.t;
					}
				}
				else {
					// Reached when neither side is a parameter and the left side is not a column.
					// The right side is then taken as the field and the left side as the value.
					fieldName = right.t;
					filterValue = left.t;
				}

				String columnName = fieldName.ToLower();

				bool mapped = false;

				// The field is looked up by columnname, ignoring case, and replaced by its
				// other:selectname. A column with no match, or a match without a select name,
				// leaves mapped false, and no filter entry is emitted for it.
				foreach (ColumnInfo column in columns.k()) {
					if (column.FP("columnname").ToLower().Equals(columnName)) {
						mapped = !StringHelper.Df(column.FP("other:selectname"));
						fieldName = column.FP("other:selectname");
						break;
					}
				}

				if (mapped) {
					// For NOT LIKE, one leading and one trailing '%' are removed, so "%abc%"
					// becomes not_contains "abc".
					if (oper.Equals("not_like")) {
						if (filterValue.IndexOf('%') == 0) {
							filterValue = filterValue.Substring(1);
						}
						if (filterValue.Length > 0 && filterValue.LastIndexOf('%') == filterValue.Length - 1) {
							filterValue = filterValue.Substring(0, filterValue.Length - 1);
						}
						oper = "not_contains";
					} else if (oper.Equals("like")) {
						if (filterValue.IndexOf('%') == 0 && filterValue.LastIndexOf('%') != filterValue.Length - 1) {
							filterValue = filterValue.Substring(1);
							oper = "ends_with";
						} else if (filterValue.IndexOf('%') != 0 && filterValue.LastIndexOf('%') == filterValue.Length - 1) {
							filterValue = filterValue.Substring(0, filterValue.Length - 1);
							oper = "starts_with";
						} else {
							if (filterValue.IndexOf('%') == 0) {
								filterValue = filterValue.Substring(1);
							}
							if (filterValue.Length > 0 && filterValue.LastIndexOf('%') == filterValue.Length - 1) {
								filterValue = filterValue.Substring(0, filterValue.Length - 1);
							}
							oper = "contains";
						}
					}

					// Each entry is written as {"field": F, "type": T, "value": V}, with a comma
					// before it when filters.D() is already above zero. A list value is written
					// unchanged because it already carries its brackets and quoted items.
					if (filters.D() > 0) {
						filters.Fg(",");
					}

					filters.Fg("{");
					filters.Fg("\"field\": ");

					filters.Fg(StringHelper.DZ(fieldName));
					filters.Fg(", \"type\": ");

					filters.Fg(StringHelper.DZ(oper));

					filters.Fg(", \"value\": ");

					if (isList) {
						filters.Fg(filterValue);
					} else {
						filters.Fg(StringHelper.DZ(filterValue));
					}

					filters.Fg("}");
				}
			}
		}
	}

	#endregion

	#region InsightsProviderFactory

	sealed class InsightsProviderFactory : ProviderFactoryBase
	{
		/// <summary>
		/// Each call returns a new provider, which in turn holds a new builder.
		/// </summary>
		public override FilterProviderBase CreateProvider() {
			FilterProviderBase provider = new InsightsFilterProvider();

			return provider;
		}
	}

	#endregion

	#region OAuthTokenOperation

	/// <summary>
	/// Returns an OAuth access token. When the token is already known after Start, it is returned
	/// with its expiry; otherwise the OAuth authorization source is run with the gathered
	/// parameters.
	/// </summary>
	class OAuthTokenOperation : RecordPager, IOperation {

		internal static byte[] TokenBytes;

		public string Describe() {
			StringAppender info = new StringAppender();

			info.Fg("<mirorel:info                     desc='Gets the OAuthToken from Facebook.'>");
			info.Fg("<input name='AuthMode'        description='The authentication mode to use. Select App for getting authentication tokens via a Windows forms app. Select Web for getting authentication tokens via a Web app.' />");
			info.Fg("<input name='AuthType'        description='An optional parameter to pass Facebook. Set the value to rerequest to request the same permissions again if the user declined some of them.' />");
			info.Fg("<input name='Permissions'     description='A comma-separated list of permissions to request from the user. Please check the Facebook API for a list of available permissions.'/>");
			info.Fg("<input name='CallbackUrl'     description='The URL the user will be redirected to after authorizing your application. Only needed when the AuthMode is Web. Note that this must match the Site URL and App Domain you have specified in your Facebook app settings.'/>");
			info.Fg("<input name='Verifier'        description='The verifier returned from Facebook after the user has authorized your app to have access to their data. This value will be returned as a parameter to the callback URL in GetAuthURL.'/>");
			info.Fg("<output name='oauthaccesstoken'    description='The access token used for communication with Facebook.'/>");
			info.Fg("<output name='ExpiresIn'           description='The remaining lifetime on the access token. A -1 denotes that it will not expire.'/>");
			info.Fg("</mirorel:info>");

			return info.ToString();
		}

		/// <summary>
		/// The inputs go into QueryParams under callback_url, auth_type and Scope (capital S)
		/// before Start runs. AccessToken is read after Start, so whatever Start leaves in
		/// QueryParams decides the branch taken.
		/// </summary>
		public void Execute(ActionContext context) {

			QueryParams = context.Fd();

			QueryParams.Fc("callback_url", context.Bm("CallbackUrl"));
			QueryParams.Fc("auth_type", context.Bm("AuthType"));
			QueryParams.Fc("Scope", context.Bm("Permissions"));

			this.Start(context);

			if (!StringHelper.Df(QueryParams.FP("AccessToken"))) {

				// Outputs the expiry stored on the connection under _persist_oauthexpiresin, not a
				// value freshly returned by Facebook.
				context.Ba("ExpiresIn", Connection.FP("_persist_oauthexpiresin"));
				context.Ba("oauthaccesstoken", QueryParams.FP("AccessToken"));
				context.Fl();
			} else {
				// Applies only when initiateoauth matches "getandrefresh" or "true" under
				// StringHelper.Dj. In that case the connection's Permissions replace the request's
				// Scope unless they are empty or "all".
				if (!StringHelper.Df(Connection.FP("initiateoauth")) && (StringHelper.Dj(Connection.FP("initiateoauth"), "getandrefresh") || StringHelper.Dj(Connection.FP("initiateoauth"), "true"))) {
					// Use the configured permissions unless all permissions are requested.
					if (!StringHelper.Df(Connection.FP("Permissions")) && !StringHelper.Dj(Connection.FP("Permissions"), "all")) {
						QueryParams.Fc("Scope", Connection.FP("Permissions"));
					}
				}

				// Any exception from the authorization source, of whatever type, is wrapped in an
				// HttpClientException.
				try {
					((IDataSource)(object)context).BQ(new OAuthAuthorization(), QueryParams);
				} catch (Exception exc) {
					throw new HttpClientException(exc);
				}
			}
		}
	}

	#endregion

	#region AuthUrlOperation

	/// <summary>
	/// Produces the authorization URL that a user opens in a browser to grant the app access.
	/// </summary>
	class AuthUrlOperation : RecordPager, IOperation {

		internal static char[] Delimiters;

		/// <summary>
		/// The default permission list appears only in this description text. Execute copies
		/// whatever the Permissions input holds.
		/// </summary>
		public string Describe() {
			StringAppender info = new StringAppender();

			info.Fg("<mirorel:info    desc='Gets an AuthURL from Facebook. You will request the auth token from this URL.'>");
			info.Fg("<input name='CallbackUrl' description='The URL the user will be redirected to after authorizing your application. This value must match the Site URL and App Domain in the Facebook app settings.'/>");
			info.Fg("<input name='Permissions' description='A comma-separated list of permissions to request from the user. Please check the Facebook API for a list of available permissions.'  default='user_events,user_status,user_birthday,user_photos,user_videos,user_likes,user_about_me,user_education_history,user_hometown,user_location,user_relationships,user_relationship_details,user_religion_politics,user_website,user_work_history,user_tagged_places,read_insights,publish_actions,manage_pages,read_page_mailboxes,ads_read,user_posts,publish_pages'/>");
			info.Fg("<input name='AuthType'    description='An optional parameter to pass Facebook. Set the value to rerequest to request the same permissions again if the user declined some of them.' />");
			info.Fg("<output name='URL' desc='The authorization URL, entered into a Web browser to obtain the verifier token and authorize your app.'/>");
			info.Fg("</mirorel:info>");

			return info.ToString();
		}

		/// <summary>
		/// Copies the inputs under callback_url, auth_type and lowercase "scope". It then calls
		/// Initialize(context, false) rather than Start before running the URL generator, and wraps
		/// any failure in an HttpClientException.
		/// </summary>
		public void Execute(ActionContext context) {

			QueryParams = context.Fd();

			QueryParams.Fc("callback_url", context.Bm("CallbackUrl"));
			QueryParams.Fc("auth_type", context.Bm("AuthType"));
			QueryParams.Fc("scope", context.Bm("Permissions"));

			//Get the URL
			Initialize(context, false);

			try {
				((IDataSource)(object)context).BQ(new AuthorizationUrlGenerator(), QueryParams);
			} catch (Exception exc) {
				throw new HttpClientException(exc);
			}
		}
	}

	#endregion
}
