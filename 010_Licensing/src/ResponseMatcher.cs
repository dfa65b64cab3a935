/*
 * Watches name/value pairs from a response, records a matching rule and collects the values of
 * selected keys. When endName is null, UpdateMatched switches matching on at any name; otherwise
 * only at the name equal to endName. ApplyRules then evaluates each pair while matching is on and
 * switches it off after the pair named endName.
 */
using System;

namespace Licensing
{
	internal class ResponseMatcher : IDiffApplier
	{
		private ExecutionError matchedRule;

		private bool active;

		private string endName;

		private ItemList2<string> containsValues;

		private ItemList2<string> equalsValues;

		protected internal ItemList2<string> ContainsKeys;

		protected internal ItemList2<string> EqualsKeys;

		protected internal ItemList2<string> RuleKeys;

		protected internal ItemList2<ExecutionError> RuleList;

		protected internal static readonly string DefaultCode = "500";

		public void UpdateMatched(CharBuffer name)
		{
			bool skip = this.active || (this.endName != null && !name.ToString().Equals(this.endName));
			if (!skip)
			{
				this.active = true;
			}
		}

		public void ApplyRules(CharBuffer name, CharBuffer value)
		{
			bool isActive = this.active;
			if (isActive)
			{
				string text = name.ToString();
				this.Evaluate(text, value);
				bool keep = (this.endName == null || !text.Equals(this.endName));
				if (!keep)
				{
					this.active = false;
				}
			}
		}

		private void Evaluate(string key, CharBuffer value)
		{
			// RuleKeys and RuleList are parallel, so the rule for a key sits at that key's index.
			// A "CONTAINS" rule matches when Y finds its value, and other rules need whole-value
			// equality. A later match overwrites matchedRule.
			bool flag = this.RuleKeys != null && this.RuleKeys.Contains(key);
			if (flag)
			{
				ExecutionError rule = this.RuleList.n(this.RuleKeys.IndexOf(key));
				flag = ExpressionUtil.qD(rule.C(), "CONTAINS");
				if (flag)
				{
					flag = value.Y(rule.K()) > -1;
					if (flag)
					{
						this.matchedRule = rule;
					}
				}
				else
				{
					flag = value.Equals(rule.K());
					if (flag)
					{
						this.matchedRule = rule;
					}
				}
			}
			// Only non-empty values are collected. ContainsKeys, EqualsKeys and containsValues are
			// used without a null check, while equalsValues is created on first use.
			flag = (value.b() > 0 && this.ContainsKeys.Contains(key));
			if (flag)
			{
				this.containsValues.Add(ExpressionUtil.hn(value.ToString()));
			}
			flag = (value.b() > 0 && this.EqualsKeys.Contains(key));
			if (flag)
			{
				bool missing = this.equalsValues == null;
				if (missing)
				{
					this.equalsValues = new ItemList2<string>();
				}
				this.equalsValues.Add(ExpressionUtil.hn(value.ToString()));
			}
		}
	}
}
