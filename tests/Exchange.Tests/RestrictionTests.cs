/*
 * Turns a WHERE on Calendar into EWS restriction XML and compares the exact text, along with the
 * calendar view settings written into the OperationItem passed in. Update values are checked for
 * pairing with their fields, and a lone leading wildcard must throw.
 */
using ceo190K;
using EvdeFen.Sql;
using Xunit;

namespace Exchange.Tests {
	/// <summary>The WHERE of a Calendar query as the EWS restriction EwsRestrictionBuilder builds from it.</summary>
	public class RestrictionTests {
		/// <summary>
		/// Puts a SELECT on Calendar before the WHERE and passes the view item so the test can read
		/// what GetRestriction set on it. An empty string comes back when no part of the WHERE goes
		/// into the restriction.
		/// </summary>
		private static string Restriction(string where, OperationItem view) {
			SqlParser query = SqlParser.Parse("SELECT * FROM [Calendar] WHERE " + where);
			TableColumns columns = new TableColumns(new ExchangeDataConnection().GetColumns(null, null, "Calendar"));
			return new EwsRestrictionBuilder(query.GetStatement(), columns, query.GetStatementType(), false).GetRestriction(view);
		}

		private const string Subject = "<t:FieldURI FieldURI=\"item:Subject\" />";

		[Fact]
		public void ComparisonsLikeInAndLogicBecomeRestrictionElements() {
			OperationItem view = new OperationItem();
			Assert.Equal("<t:Contains ContainmentMode=\"Prefixed\" ContainmentComparison=\"Exact\" >" + Subject + "<t:Constant Value=\"Lau\" /></t:Contains>", Restriction("Subject LIKE 'Lau%'", view));
			Assert.Equal("<t:Contains ContainmentMode=\"Substring\" ContainmentComparison=\"Exact\" >" + Subject + "<t:Constant Value=\"aun\" /></t:Contains>", Restriction("Subject LIKE '%aun%'", view));
			// IN becomes an Or of IsEqualTo elements, and the & in 'B&C' is escaped as &amp; in
			// the attribute.
			Assert.Equal("<t:Or><t:IsEqualTo>" + Subject + "<t:FieldURIOrConstant><t:Constant Value=\"A\" /></t:FieldURIOrConstant></t:IsEqualTo>" +
				"<t:IsEqualTo>" + Subject + "<t:FieldURIOrConstant><t:Constant Value=\"B&amp;C\" /></t:FieldURIOrConstant></t:IsEqualTo></t:Or>", Restriction("Subject IN ('A', 'B&C')", view));
			Assert.Equal("<t:And><t:IsNotEqualTo>" + Subject + "<t:FieldURIOrConstant><t:Constant Value=\"x\" /></t:FieldURIOrConstant></t:IsNotEqualTo>" +
				"<t:IsGreaterThan><t:FieldURI FieldURI=\"item:ReminderMinutesBeforeStart\" /><t:FieldURIOrConstant><t:Constant Value=\"15\" /></t:FieldURIOrConstant></t:IsGreaterThan></t:And>",
				Restriction("Subject <> 'x' AND ReminderMinutesBeforeStart > 15", view));
			// There is no Start or End bound here, so no calendar view is asked for.
			Assert.False(view.Has("UseCalendarView"));
		}

		[Fact]
		public void StartAndEndBoundsBecomeTheCalendarViewAndRecurrenceStaysClientSide() {
			OperationItem view = new OperationItem();
			// With both bounds the second is left to the calendar view; dates go out in ISO form.
			Assert.Equal("<t:IsGreaterThanOrEqualTo><t:FieldURI FieldURI=\"calendar:Start\" /><t:FieldURIOrConstant><t:Constant Value=\"2024-03-01T00:00:00Z\" /></t:FieldURIOrConstant></t:IsGreaterThanOrEqualTo>",
				Restriction("[Start] >= '2024-03-01' AND [End] <= '2024-03-31'", view));
			// The view keeps the bounds as the SQL wrote them, while the restriction's Start
			// constant is in UTC ISO form.
			Assert.Equal("true", view.GetAttribute("UseCalendarView"));
			Assert.Equal("2024-03-01", view.GetAttribute("CalendarStartValue"));
			Assert.Equal("2024-03-31", view.GetAttribute("CalendarEndValue"));
			// IsRecurring gives no restriction at all, so it is left to the rows read.
			Assert.Equal("", Restriction("IsRecurring = True", new OperationItem()));
		}

		[Fact]
		public void EachUpdateValueIsPairedWithItsOwnField() {
			SqlParser query = SqlParser.Parse("UPDATE [Calendar] SET ParentFolderId = 'F1', Subject = 'New', Location = 'Room 2' WHERE ItemId = 'AAA1'");
			TableColumns columns = new TableColumns(new ExchangeDataConnection().GetColumns(null, null, "Calendar"));
			EwsRestrictionBuilder builder = new EwsRestrictionBuilder(query.GetStatement(), columns, query.GetStatementType(), false);
			builder.GetUpdateValues();
			// ParentFolderId is set but left out of both lists. Subject and Location keep their
			// SET order, so the i-th value belongs to the i-th name.
			Assert.Equal(new[] { "Subject", "Location" }, builder.GetFieldNames().ToArray(typeof(string)));
			Assert.Equal(new[] { "New", "Room 2" }, builder.GetFieldValues().ToArray(typeof(string)));
		}

		[Fact]
		public void ALeadingWildcardAloneIsRefused() {
			// '%aun' fits neither the Prefixed ('Lau%') nor the Substring ('%aun%') form, so the
			// builder throws.
			Assert.ThrowsAny<System.Exception>(() => Restriction("Subject LIKE '%aun'", new OperationItem()));
		}
	}
}
