/*
 * Chooses whether a query is paged in parallel. An Enabled policy still yields DisabledValue in
 * three cases: MaxThreads is 1 or less (default 5), HTTPTestFile or GenerateHTTPTestFile is set,
 * or the statement is neither SELECT nor GETDELETED. Otherwise the stored mode is returned
 * unchanged.
 */
using System;
using EvdeFen;
using EvdeFen.Sql;

namespace ODataProvider {
/// <summary>
/// Connection side pagination mode
/// </summary>
	internal sealed class ParallelismPolicy {
	private int mode;
	public ParallelismPolicy(int p) {
		mode = p;
	}

	public static int DisabledValue = 0;
	public static int EnabledValue = 1;
	public static ParallelismPolicy Enabled = new ParallelismPolicy(EnabledValue);
	public static ParallelismPolicy Disabled = new ParallelismPolicy(DisabledValue);
	protected internal ParallelismPolicy() : this(DisabledValue) {}
	public int ResolveMode(EvdeFen.Sql.IDataConnection p0, EvdeFen.Sql.SQLQuery p1) {
		if (mode == EnabledValue) {
			if (ParseIntOrDefault(p0.GetConnectionProperty("MaxThreads"), 5) <= 1)
				return DisabledValue;
			if (!StringHelper.IsNullOrEmpty(p0.GetConnectionProperty("HTTPTestFile")))
				return DisabledValue;
			if (!StringHelper.IsNullOrEmpty(p0.GetConnectionProperty("GenerateHTTPTestFile")))
				return DisabledValue;
			var n = p1.GetQuery().GetStatementType();
			if (n != StatementType.SELECT && n != StatementType.GETDELETED)
				return DisabledValue;
		}
		return this.mode;
	}
	protected internal static int ParseIntOrDefault(String r, int n) {
		// A value that cannot be parsed yields the default, so "abc" for MaxThreads counts as 5.
		try {
			return StringHelper.ToInt(r, n);
		} catch (Exception) {
			return n;
		}
	}
	} // ParallelismPolicy
}
