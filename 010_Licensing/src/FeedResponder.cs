using System;

namespace Licensing
{

	/// <summary>
	/// Receives feed items and passes them on to the data visitor
	/// or to the output handler.
	/// </summary>
	internal sealed class FeedResponder : IResponseSink
	{

		/// <summary>
		/// The visitor that handles the data, if any.
		/// </summary>
		private IValueVisitor visitor = null;

		/// <summary>
		/// Whether or not this document was initialized.
		/// </summary>
		private bool initialized = false;

		/// <summary>
		/// The last exception that was generated.
		/// </summary>
		private LogException lastError = null;

		/// <summary>
		/// The output handler.
		/// </summary>
		private IAuditSink handler = null;

		/// <summary>
		/// The collected rows, if any.
		/// </summary>
		private NodeList rows = null;

		/// <summary>
		/// The operation information.
		/// </summary>
		private ServiceInfo operation = null;

		/// <summary>
		/// Create the Feed Information implementation.
		/// </summary>
		/// <param name="con"> the visitor that handles the data </param>
		public FeedResponder(IValueVisitor con)
		{
			visitor = con;
		}

		/// <summary>
		/// Receive 'onfeed' events and send them onto the feed handler.
		/// </summary>
		/// <param name="context"> the script context </param>
		/// <param name="obj"> the data object to pass along </param>
		/// <exception cref="LogException"> is thrown </exception>
		public void WriteItem(ExecutionContext context, CallParams obj)
		{

			// Setup runs once, on the first item. It is marked done only when a handler exists, so
			// with a visitor and no handler it runs again for every item.
			if (!initialized)
			{

				// A visitor consumes items directly, so no output formatter is created for it.
				if (visitor == null)
				{
					this.InitializeHandler(context);
				}

				CallParams batch = context.GetInputItem();
				{
					// Look up the operation named by the batch.

					string opname = batch.GetAttribute("_opname", false);
					if (opname != null)
					{
						// The operation is looked up by the batch's "_opname" attribute. An
						// unknown name leaves operation null, and Prepare is skipped.
						this.operation = (ServiceInfo)context.Script.Operations.Get(opname);
					}

					if (this.operation != null)
					{
						this.operation.Prepare(batch);
					}

				}

				if (this.handler != null)
				{

					// initialized is set before WriteResponse, so a failure while writing the
					// header is not retried on the next item.
					initialized = true;
					this.handler.WriteResponse(context);

				}

			}

			CallParams docClone = null;
			if (context.Script.CheckPolling)
			{
				// With polling on, the clone captures values before Poll, and rows and the visitor
				// receive that clone. The handler still receives the polled object.
				docClone = CallParams.Clone(obj, false);
				obj.Poll("*");
			}

			if (rows != null)
			{
				if (docClone == null)
				{
					CallParams doc = new CallParams();

					if (obj.IsRaw())
					{
						doc.SetRaw(true);
					}

					// Rows store a copy, keeping the raw flag, so later changes to the original do
					// not reach the collected rows.
					doc.Assign(obj, false);
					ValueArgs fc = new ValueArgs(doc);
					rows.Add(fc);
				}
				else
				{
					rows.Add(docClone);
				}
			}

			if (visitor != null)
			{
				ValueArgs feedContext = null;
				if (docClone == null)
				{
					feedContext = new ValueArgs(obj);
				}
				else
				{
					feedContext = new ValueArgs(docClone);
				}
				visitor.Visit(feedContext);
				// handle the data within this statement
			}
			else if (this.handler != null)
			{
				// or pass to the feed handler.
				this.handler.WriteItem(context, obj);
			}

		}

		private void InitializeHandler(ExecutionContext ctx)
		{

			string type;
			ITextFormatter di;

			// No handler is created when there is no feed output, which means items are then
			// dropped without output.
			if (this.handler != null || ctx.FeedOutput == null)
			{
				// already have a feed handler or no way to write the output
				// don't initialize a new feed handler.
				return;
			}

			type = ctx.Script.Format;

			if (type != null && !type.Equals(""))
			{

				// Format names are matched exactly and are case-sensitive.
				if (type.Equals("html"))
				{
					this.handler = new HtmlResponseWriter();
				}
				else if (type.Equals("json"))
				{
					this.handler = new JsonFormatter();
				}
				else if (type.Equals("jsonp"))
				{
					this.handler = new JsonpRenderer();
				}
				else if (type.Equals("atom"))
				{
					this.handler = new AtomFormatter();
				}
				else if (type.Equals("rss"))
				{
					this.handler = new RssFormatter();
				}
				else if (type.Equals("iqy"))
				{
					this.handler = new PassThroughFormatter();
				}
				else if (type.Equals("infoxml"))
				{
					this.handler = new PassThroughFormatter();
				}
				else if (type.Equals("info-j"))
				{
					this.handler = new PassThroughFormatter();
				}
				else if (type.Equals("raw_response_bytes"))
				{
					this.handler = new PassThroughFormatter();
				}
				else if (type.Equals("console"))
				{
					this.handler = new ConsoleResponse();
				}
				else if (type.Equals("dsmetadata"))
				{
					this.handler = new DataServicesMetadataFormatter();
				}
				else if (type.Equals("wsdl"))
				{
					this.handler = new PassThroughFormatter();
				}
				else if (type.Equals("googlegadgetinfo"))
				{
					this.handler = new PassThroughFormatter();
				}
				else if (type.Equals("csv") || type.Equals("tsv"))
				{
					this.handler = new CsvFormatter();
				}
				else if (type.Equals("soap"))
				{
					this.handler = new SoapFormatter();
				}
				else if (type.Equals("odata"))
				{
					this.handler = new AtomFeedWriter();
				}
				else if (type.Equals("odata_json"))
				{
					this.handler = new ODataJsonFormatter();
				}
				else if (type.Equals("dsdefault"))
				{
					this.handler = new DataServicesFormatter();
				}
				else if (type.Equals("dsdefault_json"))
				{
					this.handler = new DataServicesJsonFormatter();
				}
				else if (type.Equals("odata_action"))
				{
					this.handler = new ODataActionFormatter();
				}
				else if (type.Equals("odata_action_json"))
				{
					this.handler = new ODataActionJsonFormatter();
				}
				else if (type.Equals("phone"))
				{
					this.handler = new PhoneFormatter();
				}
				else if (type.Equals("phoneinfo") || type.Equals("null"))
				{
					this.handler = new PassThroughFormatter();
				}
				else if (type.Equals("sharepoint"))
				{
					this.handler = new SharePointFormatter();
				}
				else if (type.Equals("swagger"))
				{
					this.handler = new SwaggerFormatter();
				}
				else if (type.Equals("oas"))
				{
					this.handler = new OasFormatter();
				}
				else
				{

					di = null;
					try
					{
						// Any other name is looked up as a custom formatter. Lookup errors are
						// treated the same as not found.
						di = ctx.GetFormatter(type);
					}
					catch (System.Exception)
					{
						//Intentional.
					}

					if (di != null)
					{
						this.handler = new CustomFormatWriter(di);
					}
					else
					{
						// This error is stored for reporting, and output falls back to RSS.
						lastError = new LogException("format", "Feed formatter " + type + " could not be found. Using rss to report error.");
					}

				}

			}

			if (this.handler == null)
			{
				// Empty, unknown or unresolved formats fall back to RSS, and the script's format
				// is updated to match.
				this.handler = new RssFormatter();
				ctx.Script.Format = "rss";
			}

			NameCheck.PrepareOutput(ctx);

		}
	}

}
