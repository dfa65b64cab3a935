/*
 * Renders response items as plain text and sends each item as it arrives, encoded with
 * TextEncoding2.hA, to ctx.bqa. WriteResponse(ctx) sets the layout: table mode and column width.
 * Each WriteResponse(ctx, item) formats one item through AppendItem, adds the header line for the
 * first item, and flushes. In list mode each attribute becomes a left-aligned name and value line
 * under an item banner. In table mode values fill right-aligned fixed-width columns chosen from
 * the first item.
 */
using System;

namespace Licensing
{
	internal sealed class ConsoleResponse: IAuditSink, IResponseSink
	{

		/// <summary>
		/// Appends the attribute values of one item to the buffered text, either as
		/// a list of name/value lines or as a row of aligned columns.
		/// </summary>
		/// <param name="rNode">The item being written.</param>
		private void AppendItem(CallParams rNode)
		{
			// grab the children
			NodeList nameList = rNode.yk(null, false);

			// Names are sorted, so lines and columns come out in alphabetical order.
			string [] nameArray = new string[nameList.g()];
			for (int i = 0; i < nameList.g(); i++)
			{
				nameArray[i] = (string) nameList.p(i);
			}
			System.Array.Sort(nameArray);

			if(tableMode == 0)
			{
				rowText += "\n  ##### Item " + itemCount + "#####\n";

				for (int i = 0; i < nameArray.Length;  i++)
				{
					string name = nameArray[i];
					ItemReference obj = NameCheck.ME(name);

					if (obj == null)
					{
						continue;
					}

					rowText += "\n" + formatString(name) + " : " + objToString(rNode.yQ(name, true));
				}
			}
			else
			{
				// Columns are fixed by the first item and columnNames is never reset. Later items
				// show only those columns, in that order.
				if (columnNames == null)
				{
					columnNames = new NodeList();

					for (int i = 0; i < nameArray.Length; i++)
					{
						string name = nameArray[i];
						ItemReference obj = NameCheck.ME(name);

						// Names with no ItemReference, or whose D is "rss", are left out of the
						// table.
						if (obj == null
							||
								(
									obj.D != null
									&& obj.D.Equals("rss")
								)
							)
						{
							continue;
						}

						columnNames.Add(name);
						headerRow += formatString(obj.U);
						this.rowText += formatString(objToString(rNode.yQ(name, true)));

						columnCount++;
					}

					// if atleast one result value hasn't been added,
					// add everything.
					if (columnCount == 0)
					{
						for (int i = 0; i < nameArray.Length; i++)
						{
							string name = nameArray[i];
							ItemReference obj = NameCheck.ME(name);

							columnNames.Add(name);
							headerRow += formatString(obj != null ? obj.U : name);
							this.rowText += formatString(objToString(rNode.yQ(name, true)));

							columnCount++;
						}
					}
				}
				else
				{
					for (int i = 0; i < columnNames.g(); i++)
					{
						string name = (string) columnNames.p(i);

						this.rowText += formatString(objToString(rNode.yQ(name, true)));
					}
				}
			}
		}

		public void WriteResponse(ExecutionContext ctx, CallParams x)
		{
			columnCount = 0;
			itemCount++;

			headerRow = "";
			rowText = "";

			AppendItem(x);

			// headerRow is added only for the first item. In list mode headerRow stays empty, so
			// that line is just a newline.
			if (itemCount == 1)
				contents.cw(headerRow + "\n");

			contents.cw(rowText + "\n");

			Flush(ctx);

		}

		public void WriteContent(ExecutionContext ctx)
		{
			Flush(ctx);
		}

		/**
		 * Sends the buffered text to the output stream.
		 */
		private void Flush(ExecutionContext ctx)
		{
			try
			{
				byte[] responseBytes =TextEncoding2.hA(contents.ToString());
				
				if (ctx.bqa != null)
				{
                    ctx.bqa.OP(responseBytes);
                    ctx.bqa.OD();
				}

				// The buffer is replaced even when ctx.bqa is null, so text written without an
				// output target is dropped.
				contents = new CharBuffer();
			}
			catch (Exception ex)
			{
				throw new LogException("rsb:console_repsonse", "Unable to write to the console."
						+ "The write failed because of the following error." +
						ExceptionText.e(ex));
			}
		}

		private string objToString(NodeList values)
		{
			string str = "";
			
			if (values != null)
			{
				// A single value is used as is, and zero values give an empty string. Several
				// values are joined with commas after each passes through NameCheck.F with ',' and
				// '/'.
				if (values.g() == 1)
				{
					str = (string) values.p(0);
				} else 
				{
					for (int i = 0; i < values.g(); i++)
					{
						if (i != 0)
							str += ',';

						str += NameCheck.F((string) values.p(i), new char[] {','} , '/');
					}
				}
			}

			return str;
		}

		/**
		 * Utility method to trim or add spaces to a string to make
		 * it the required size.
		 * @param str The unformatted string.
		 * @return The formatted string.
		 */
		private string formatString(string str)
		{
			if (str.Length > columnWidth - 1)
			{
				str = StringUtil2.i(str, 0 , columnWidth - 6) + " ...";
			}

			string fmt;

			fmt = "{0,";
			// Composite format alignment: with width 20, list mode builds "{0,-20}", padding on
			// the right, and table mode builds "{0,20}", padding on the left. Strings longer than
			// columnWidth - 1 are first cut with StringUtil2.i and given " ...".
			if (tableMode == 0)
				fmt += "-";

			fmt = fmt + columnWidth + "}";


			string formatted_string = System.String.Format(fmt, str);

			return formatted_string;
		}

		public void HandleError(ExecutionContext ctx, LogException throwable)
		{
			throw throwable;
		}

		public void WriteResponse(ExecutionContext ctx)
		{
			// These settings only affect items formatted after this call, because AppendItem and
			// formatString read the fields directly.
			if (ctx.bpt.I)
				tableMode = 1;
			
			string rootPath = (ctx.bpt).bjo;

			if (rootPath != null)
			{
				int RLvl = NameCheck.X(rootPath);
				if (RLvl != 0)
					columnWidth = RLvl;

				// A width below 10 is raised to 10, but only when rootPath is non-null; otherwise
				// the default of 20 stays.
				if (columnWidth < 10)
					columnWidth = 10;
			}
		}

		private int columnWidth = 20;
		private int tableMode = 0;
		private int columnCount = 0;
		private NodeList columnNames = null;
		private CharBuffer contents = new CharBuffer();
		private int itemCount = 0;
		private string headerRow = "";
		private string rowText = "";

	}
}
