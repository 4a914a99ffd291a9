using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace Exchange.Tests {
	/// <summary>
	/// A local EWS endpoint on 127.0.0.1 for the tests: it keeps each SOAP request it gets and
	/// answers with the text the test gives.
	/// </summary>
	internal sealed class LocalEws : LocalServer {
		private readonly Func<string, string> answer;
		public readonly string Url;
		public string LastRequest = "";

		public LocalEws(Func<string, string> answer) {
			this.answer = answer;
			Url = Root + "EWS/Exchange.asmx";
		}

		protected override void Answer(HttpListenerContext context) {
			string body;
			using (StreamReader reader = new StreamReader(context.Request.InputStream, Encoding.UTF8)) {
				body = reader.ReadToEnd();
			}
			LastRequest = body;
			Reply(context, "text/xml; charset=utf-8", answer(body));
		}

		private static readonly XNamespace M = "http://schemas.microsoft.com/exchange/services/2006/messages", T = "http://schemas.microsoft.com/exchange/services/2006/types";

		/// <summary>
		/// Answers a request as a store of items would: FindItem gives the items its restriction and
		/// calendar view hold for, GetItem the items it names (a GetItem without an id fails schema validation, as EWS's does), UpdateItem sets the fields it sends and
		/// DeleteItem removes the item.
		/// </summary>
		internal static string Apply(List<XElement> items, string request) {
			XElement body = XElement.Parse(request).Descendants().First(e => e.Parent.Name.LocalName == "Body");
			List<string> ids = body.Descendants(T + "ItemId").Select(e => e.Attribute("Id").Value).ToList();
			XElement restriction = body.Element(M + "Restriction"), view = body.Element(M + "CalendarView");
			switch (body.Name.LocalName) {
				case "FindItem":
					return SelectTests.FindItem().Replace("<t:CalendarItem><t:ItemId Id=\"AAA2\" ChangeKey=\"CK2\"/></t:CalendarItem>", string.Concat(items.Where(i => (restriction == null || Holds(restriction.Elements().First(), i))
						&& (view == null || (Value(i, "Start").CompareTo(Value(view, "@EndDate")) < 0 && Value(i, "End").CompareTo(Value(view, "@StartDate")) > 0)))));
				case "GetItem":
					return ids.Count == 0 ? "<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body><s:Fault><faultcode>a:ErrorSchemaValidation</faultcode><faultstring>The request failed schema validation.</faultstring></s:Fault></s:Body></s:Envelope>" : SelectTests.Reply("GetItem", "<m:Items>" + string.Concat(items.Where(i => ids.Contains(Id(i)))) + "</m:Items>");
				case "UpdateItem":
					XElement updated = items.First(i => Id(i) == ids[0]);
					foreach (XElement field in body.Descendants(T + "SetItemField")) {
						XElement value = field.Element(T + "CalendarItem").Elements().First();
						updated.SetElementValue(value.Name, value.Value);
					}
					return SelectTests.Reply("UpdateItem", "<m:Items>" + new XElement(updated.Name, updated.Element(T + "ItemId")) + "</m:Items>");
				default:
					items.RemoveAll(i => ids.Contains(Id(i)));
					return SelectTests.Reply("DeleteItem", "");
			}
		}

		/// <summary>A calendar item for the store: half an hour from start, recurring as an occurrence.</summary>
		internal static XElement Item(string id, string subject, string start, string type) {
			return XElement.Parse("<t:CalendarItem xmlns:t=\"" + T + "\"><t:ItemId Id=\"" + id + "\" ChangeKey=\"K" + id + "\"/><t:Subject>" + subject + "</t:Subject><t:Start>" + start + "</t:Start><t:End>" + start.Replace(":00:00Z", ":30:00Z") +
				"</t:End><t:IsRecurring>" + (type == "Occurrence" ? "true" : "false") + "</t:IsRecurring><t:CalendarItemType>" + type + "</t:CalendarItemType></t:CalendarItem>");
		}

		private static string Id(XElement item) {
			return item.Element(T + "ItemId").Attribute("Id").Value;
		}

		/// <summary>A field of an item (ItemId its id, @name an attribute).</summary>
		private static string Value(XElement item, string field) {
			return Sortable(field == "ItemId" ? Id(item) : field.StartsWith("@") ? (string)item.Attribute(field.Substring(1)) : (string)item.Element(T + field) ?? "");
		}

		/// <summary>A date as a sortable UTC date, other text as it is.</summary>
		private static string Sortable(string text) {
			DateTime date;
			return text.Contains("-") && DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out date) ? date.ToString("s") : text;
		}

		private static bool Holds(XElement restriction, XElement item) {
			switch (restriction.Name.LocalName) {
				case "And": return restriction.Elements().All(r => Holds(r, item));
				case "Or": return restriction.Elements().Any(r => Holds(r, item));
				case "Not": return !Holds(restriction.Elements().First(), item);
			}
			int c = string.Compare(Value(item, restriction.Element(T + "FieldURI").Attribute("FieldURI").Value.Split(':')[1]), Sortable(restriction.Descendants(T + "Constant").First().Attribute("Value").Value), StringComparison.OrdinalIgnoreCase);
			switch (restriction.Name.LocalName) {
				case "IsEqualTo": return c == 0;
				case "IsNotEqualTo": return c != 0;
				case "IsGreaterThan": return c > 0;
				case "IsGreaterThanOrEqualTo": return c >= 0;
				case "IsLessThan": return c < 0;
				case "IsLessThanOrEqualTo": return c <= 0;
				default: throw new NotSupportedException(restriction.Name.LocalName);
			}
		}
	}
}
