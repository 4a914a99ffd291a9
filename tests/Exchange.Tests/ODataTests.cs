/*
 * Checks that the OData invoke and delete operations send their request with the HTTP method given
 * in the input. LocalGraph logs each request as the method plus the path below /v1.0/. A last test
 * checks the evaluator's Ub on a COUNT(*) column.
 */
using System;
using ceo190K;
using EvdeFen.Sql;
using Xunit;

namespace Exchange.Tests {
	public class ODataTests {
		[Fact]
		public void InvokeSendsTheRequestWithTheGivenHttpMethod() {
			using (LocalGraph graph = new LocalGraph(request => new[] { "application/json", "{\"value\":[]}" })) {
				OperationItem input = new OperationItem();
				input.SetAttribute("url", graph.Url + "Items");
				input.SetAttribute("format", "JSON");
				input.SetAttribute("httpmethod", "GET");
				new OperationContext(new OperationItem()).RunAndCollect(new ODataInvokeOperation(), input);

				Assert.Equal("GET Items", Assert.Single(graph.Requests));
			}
		}

		[Fact]
		public void DeleteSendsTheRequestWithTheGivenHttpMethod() {
			using (LocalGraph graph = new LocalGraph(request => new[] { "application/json", "" })) {
				OperationItem input = new OperationItem();
				// The id is the entity's full URL. The log drops the root, which leaves "POST
				// Items(1)".
				input.SetAttribute("id", graph.Url + "Items(1)");
				input.SetAttribute("format", "JSON");
				input.SetAttribute("httpmethod", "POST");
				new OperationContext(new OperationItem()).RunAndCollect(new ODataDeleteOperation(), input);

				Assert.Equal("POST Items(1)", Assert.Single(graph.Requests));
			}
		}

		[Fact]
		public void CountIsTakenOnATableWithoutATableKind() {
			SqlColumn count = SqlParser.Parse("SELECT COUNT(*) FROM [Items]").GetStatement().GetColumns().Get(0);
			Assert.True(new QueryCapabilityEvaluator().Ub(count));
		}
	}
}
