namespace Licensing
{

	/// <summary>
	/// Writes feed output through a custom text formatter.
	/// </summary>
	internal sealed class CustomFormatWriter : IAuditSink, IResponseSink
	{

		/// <summary>
		/// The feed implmentation.
		/// </summary>
		private ITextFormatter Q = null;

		/// <summary>
		/// Collection of writes to the output (reset after each feed
		/// of data).
		/// </summary>
		private CharBuffer R = new CharBuffer();

		/// <summary>
		/// Construct a writer for the given formatter.
		/// </summary>
		public CustomFormatWriter(ITextFormatter di)
		{
			// The formatter produces all text for this writer. This class only buffers that text
			// and writes it to the feed.
			this.Q = di;
		}

		public void WriteItem(ExecutionContext ctx, CallParams obj)
		{

			ValueArgs feedContext = new ValueArgs(obj);
			feedContext.SetInitial(false);
			string jdbcKeyValue = this.Q.FormatItem(feedContext);
			// Null or empty formatter output skips the flush, so nothing is written for that item.
			if (jdbcKeyValue != null && !jdbcKeyValue.Equals(""))
			{
				R.Append(jdbcKeyValue);
				FlushOutput(ctx);
			}

		}

		public void WriteContent(ExecutionContext ctx)
		{

			string closeFeedContent = this.Q.FormatEnd();
			if (closeFeedContent != null && !closeFeedContent.Equals(""))
			{
				R.Append(closeFeedContent);
				FlushOutput(ctx);
			}

		}

		private void FlushOutput(ExecutionContext ctx)
		{
			try
			{
				byte[] bytes = TextEncoding2.ToBytes(R.ToString());
				if (ctx.FeedOutput != null)
				{
					ctx.FeedOutput.Write(bytes);
					ctx.FeedOutput.Flush();
				}
				// The buffer is replaced only after a successful write, so text that failed to
				// write stays in the buffer.
				R = new CharBuffer();
			}
			catch (System.Exception jdbcKeyName)
			{
				// Any write failure, including a missing encoder or a broken stream, is turned
				// into a LogException.
				throw new LogException("rsb:repsonse", "Unable to write to the response." + "The write failed because of the following error." + ExceptionText.GetMessage(jdbcKeyName));
			}
		}

		public void HandleError(ExecutionContext ctx, LogException jdbcValue)
		{

			// Errors are not handled here; they always propagate to the caller.
			throw jdbcValue;

		}

		public void WriteResponse(ExecutionContext ctx)
		{

			// The opening text is formatted from the input item with no item context, before any
			// items are written.
			string feedContent = this.Q.Format(new ValueArgs(ctx.GetInputItem()), null);
			if (feedContent != null && !feedContent.Equals(""))
			{
				R.Append(feedContent);
				FlushOutput(ctx);
			}

		}
	}

}
