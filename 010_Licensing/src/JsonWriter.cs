/*
 * Keeps a stack of JsonLevel scopes, where depth is the top index and -1 means none is open. The
 * broadcast methods send the same event to every open level from 0 to depth, so each enclosing
 * scope records everything written inside it. The Current methods read the top level and need at
 * least one pushed scope.
 */
namespace Licensing
{
	internal class JsonWriter
	{
		private ItemList2<JsonLevel> levels;

		private int depth = -1;

		private bool formatted = true;

		private bool suppressEmpty = true;

		public JsonWriter()
		{
			this.levels = new ItemList2<JsonLevel>();
			this.depth = -1;
		}

		public bool IsRoot()
		{
			bool result = this.depth < 0;
			return result;
		}

		public int CountScopes()
		{
			int result = this.depth + 1;
			return result;
		}

		public void PushScope(string name)
		{
			this.levels.Add(new JsonLevel(name, this.formatted, this.suppressEmpty));
			this.depth++;
		}

		public void PopScope()
		{
			// The top level is finished, which clears its nodes, before q is called at its index
			// and depth is lowered.
			this.levels.n(this.depth).Finish();
			this.levels.q(this.depth);
			this.depth--;
		}

		public bool CurrentIsFirst()
		{
			bool result = this.levels.n(this.depth).IsEmptyScope();
			return result;
		}

		public string CurrentName()
		{
			string result = this.levels.n(this.depth).GetName();
			return result;
		}

		public string CurrentText()
		{
			string result = this.levels.n(this.depth).ToString();
			return result;
		}

		public void AppendAll(string value)
		{
			for (int i = 0; i <= this.depth; i++)
			{
				this.levels.n(i).WriteValue(value);
			}
		}

		public void CloseScopes()
		{
			for (int i = 0; i <= this.depth; i++)
			{
				this.levels.n(i).MoveUp();
			}
		}

		public void WriteAllNames(string name)
		{
			for (int i = 0; i <= this.depth; i++)
			{
				this.levels.n(i).WriteName(name);
			}
		}

		public void FlushAll()
		{
			for (int i = 0; i <= this.depth; i++)
			{
				this.levels.n(i).CloseScope();
			}
		}

		public void AddAllPairs(string name, string value)
		{
			for (int i = 0; i <= this.depth; i++)
			{
				this.levels.n(i).WritePair(name, value);
			}
		}
	}
}
