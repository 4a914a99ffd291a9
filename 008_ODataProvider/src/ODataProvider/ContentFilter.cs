/*
 * Tracks the parsed elements of one record. TryStart turns capturing on, and Process passes each
 * path and value to CheckValue while capturing is on. Capturing turns off once the path equals
 * stopTag. CheckValue keeps the last rule that matched and collects the non-empty values found
 * under capture keys and nested keys.
 */
using System;
namespace ODataProvider
{
using ODataProvider;
	internal class ContentFilter : ElementTracker
	{
		private FilterRule matchedRule = null;
		private bool capturing = false;
		private string stopTag;

		private ItemCollection<string> capturedValues;
		private ItemCollection<string> nestedValues;

		protected internal ItemCollection<string> captureKeys;
		protected internal ItemCollection<string> nestedKeys;
		protected internal ItemCollection<string> ruleKeys;
		protected internal ItemCollection<FilterRule> ruleList;

		public void TryStart(CamlStringBuilder b)
		{
			// Capturing starts only if it is off and stopTag is null or equals the builder text;
			// for example, stopTag "row" with builder text "col" leaves it off.
			bool c = capturing || (stopTag != null && !b.ToString().Equals(stopTag));
			if (!c)
			{
				capturing = true;
			}
			return;
		}
		public void Process(CamlStringBuilder b, string c)
		{
			if (capturing)
			{
				string d = b.ToString();
				CheckValue(d, c);
				if (stopTag != null && d.Equals(stopTag))
				{
					capturing = false;
				}
			}
			return;
		}
		private void CheckValue(string b, string c)
		{
			FilterRule e;

			if (ruleKeys != null && ruleKeys.Contains(b))
			{
				// ruleKeys and ruleList run in parallel, so a rule sits at the same index as its
				// key.
				e = ruleList.K(ruleKeys.IndexOf(b));
				if (StringHelper.EqualsIgnoreCase(e.O(), "CONTAINS"))
				{
					if (c.IndexOf(e.F()) > -1)
					{
						matchedRule = e;
					}
				}
				else if (c.Equals(e.F()))
				{
					matchedRule = e;
				}
			}

			if (c.Length > 0 && captureKeys.Contains(b))
			{
				capturedValues.Add(StringHelper.bq(c));
			}
			if (c.Length > 0 && nestedKeys.Contains(b))
			{
				if (this.nestedValues == null)
				{
					this.nestedValues = new ItemCollection<string>();
				}
				this.nestedValues.Add(StringHelper.bq(c));
			}
		}
		protected internal static readonly string StatusCode = "500";
	}
}
