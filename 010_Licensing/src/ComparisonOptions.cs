/*
 * Holds flags and two strings that choose what a comparison checks, and ToString renders the
 * enabled ones as a comma-separated list. Labels are appended in a fixed order that differs from
 * the field order, with request headers before response headers. LineSeparator and HttpTestFile
 * follow as name=value pairs when ExpressionUtil.qV returns false for them. With only
 * CheckStatusCode and CheckIgnoreOrder set, and qV true for both strings, the result is
 * "StatusCode,IgnoreOrder".
 */
namespace Licensing
{
	internal class ComparisonOptions
	{
		public bool CheckStatusCode;

		public bool CheckResponseHeaders;

		public bool CheckRequestHeaders;

		public bool CheckResponseLines;

		public bool CheckRequestLines;

		public bool CheckValidateUrl;

		public bool CheckValidateHttpMethod;

		public bool CheckCaseSensitive;

		public bool CheckIgnoreOrder;

		public bool EncodeRequest;

		public bool EncodeResponse;

		/// <summary>
		/// Sink is created along with the options, so it starts non-null.
		/// </summary>
		public BufferSink Sink = new BufferSink();

		public string LineSeparator;

		public string HttpTestFile;

		public override string ToString()
		{
			CharBuffer builder = new CharBuffer();
			bool enabled = this.CheckStatusCode;
			if (enabled)
			{
				builder.cw("StatusCode");
			}
			enabled = this.CheckRequestHeaders;
			if (enabled)
			{
				this.AppendSeparator(builder);
				builder.cw("RequestHeaders");
			}
			enabled = this.CheckResponseHeaders;
			if (enabled)
			{
				this.AppendSeparator(builder);
				// The label is "ResponseHeader", singular, and the encode flags below print as
				// "EncoderRequest" and "EncoderResponse", not as their field names.
				builder.cw("ResponseHeader");
			}
			enabled = this.CheckRequestLines;
			if (enabled)
			{
				this.AppendSeparator(builder);
				builder.cw("RequestLines");
			}
			enabled = this.CheckResponseLines;
			if (enabled)
			{
				this.AppendSeparator(builder);
				builder.cw("ResponseLines");
			}
			enabled = this.CheckValidateUrl;
			if (enabled)
			{
				this.AppendSeparator(builder);
				builder.cw("ValidateUrl");
			}
			enabled = this.CheckValidateHttpMethod;
			if (enabled)
			{
				this.AppendSeparator(builder);
				builder.cw("ValidateHttpMethod");
			}
			enabled = this.CheckIgnoreOrder;
			if (enabled)
			{
				this.AppendSeparator(builder);
				builder.cw("IgnoreOrder");
			}
			enabled = this.CheckCaseSensitive;
			if (enabled)
			{
				this.AppendSeparator(builder);
				builder.cw("CaseSensitive");
			}
			enabled = this.EncodeRequest;
			if (enabled)
			{
				this.AppendSeparator(builder);
				builder.cw("EncoderRequest");
			}
			enabled = this.EncodeResponse;
			if (enabled)
			{
				this.AppendSeparator(builder);
				builder.cw("EncoderResponse");
			}
			enabled = !ExpressionUtil.qV(this.LineSeparator);
			if (enabled)
			{
				this.AppendSeparator(builder);
				builder.cw("LineSeparator=").cw(this.LineSeparator);
			}
			enabled = !ExpressionUtil.qV(this.HttpTestFile);
			if (enabled)
			{
				this.AppendSeparator(builder);
				builder.cw("HttpTestFile=").cw(this.HttpTestFile);
			}
			return builder.ToString();
		}

		/// <summary>
		/// Adds a comma only when builder.b() is above zero, so the first label gets no leading
		/// separator.
		/// </summary>
		private void AppendSeparator(CharBuffer builder)
		{
			bool hasContent = builder.b() > 0;
			if (hasContent)
			{
				builder.cw(",");
			}
		}
	}
}
