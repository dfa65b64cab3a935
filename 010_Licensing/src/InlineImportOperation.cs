/*
 * Runs an imported script directly in the caller's execution context instead of a child, so no
 * arguments are pushed or copied and pushArguments has no effect. Each emitted row is counted and
 * passed unchanged to the sink the context had before md registered this object. Cache collection
 * works as in ImportOperation.
 */
namespace Licensing {
	internal sealed class InlineImportOperation : ImportOperation {
		// the number of rows emitted.
		private int readCount = 0;

		private IResponseSink responseSink = null;

		public InlineImportOperation(ExecutionContext context, string resource, string templateName) : base(context, resource, templateName) {
		}

		public InlineImportOperation(ExecutionContext context, string resource) : base(context, resource) {
		}

		public override void Run(ExecutionContext context, bool pushArguments) {
			context.bpt.bjm.cw(operation.GetRootElement());
			CallParams input = context.u("_input");
			input.Ov(inputs);
			pendingRows = new NodeList();
			try {
				responseSink = context.K();

				// md(this) is paired with z() in finally, so the registration is undone even when
				// execution throws.
				context.md(this);
				// An "@info" argument switches the run to info mode, in which
				// QueryOperation.Process returns result information instead of running its script.
				if (context.i() != null && context.i().d("@info") != null) {
					context.bpt.J = "info";
				}
				operation.Execute(context);
				if (pendingRows != null && pendingRows.g() > 0) {
					operation.GetRootElement().GetCache().yA(context, pendingRows);
				}
			} finally {
				context.z();
				context.bpt.bjm.b();
			}
		}

		public override void Emit(ExecutionContext context, CallParams row) {
			readCount++;
			if (responseSink != null) {
				responseSink.Emit(context, row);
			}
			if (operation.GetRootElement() != null && operation.GetRootElement().GetCache() != null) {
				ResponseCache cache = operation.GetRootElement().GetCache();
				if (!cache.V() && cache.o) {
					if (pendingRows.g() == 0) {
						pendingRows.Add((object)CallParams.X(context.V(), false));
					}
					pendingRows.Add((object)CallParams.X(row, false));
				}
			}
		}
	}
}
