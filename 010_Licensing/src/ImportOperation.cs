/*
 * Loads a script named by a resource string and runs it in a child execution context, acting as
 * the child's response sink so each emitted row is passed back to the caller's sink. The
 * constructor picks how the script is obtained from the resource prefix and file state. Run
 * captures the caller's outputs, arguments, variables and sink for Emit to use, then executes.
 * Rows emitted while the root element's cache is collecting are gathered and handed to the cache
 * once execution ends.
 */
namespace Licensing {
	internal class ImportOperation : IJobRunner, IResponseSink {

		/// <summary>
		/// Filled by NameCheck.T: slot 0 names the script to load, and slot 1, when set, is copied
		/// to the child context's bpt.o in Run.
		/// </summary>
		private string[] references = new string[2];

		private IResponseSink responseSink = null;

		private ExecutionContext currentContext = null;

		private CallParams arguments = null;

		private CallParams variables = null;

		private CallParams outputs = null;

		/// <summary>
		/// Set by Emit; tells Run's finally block to call TT on the calling context.
		/// </summary>
		private bool emitted = false;

		private string source = "";

		protected internal IRequestHandler operation;

		protected internal NodeList pendingRows = new NodeList();

		protected internal CallParams inputs = new CallParams();

		public ImportOperation(ExecutionContext context, string resource, string templateName) {
			bool isResource = false;
			bool isJar = false;
			bool isCompiled = false;
			bool isDatabase = false;

			bool isTemplate = false;
			//Check resource type
			if (resource.StartsWith("resource://")) {
				source = StringUtil2.b(resource, "resource://".Length);
				isResource = true;
			} else if (resource.StartsWith("jar://")) {
				source = StringUtil2.b(resource, "jar://".Length);
				isJar = true;
			} else if (resource.StartsWith("compiled://")) {
				source = StringUtil2.b(resource, "compiled://".Length);
				isCompiled = true;
			} else if (resource.StartsWith("database://")) {
				source = StringUtil2.b(resource, "database://".Length);
				isDatabase = true;
			} else if (resource.StartsWith("template://")) {
				source = StringUtil2.b(resource, "template://".Length);
				isTemplate = true;
			} else {
				source = resource;
			}

			// factor out references
			NameCheck.T(source, inputs, references);
			//a spreadsheet source is handled as a template
			if (!isTemplate && (references[0] != null && references[0].EndsWith(".xlsx"))) {
				isTemplate = true;
			}

			if (isCompiled) {
				operation = new FileSourceOperation(references[0], templateName);
			} else if (isDatabase) {
				operation = new ScriptProcessor((string)null);
				((ScriptProcessor) operation).Parse((string)null, references[0], NameCheck.YN(context, source), (string)null, (string)null);
			} else if (isTemplate) {
				operation = new ArchiveOperation(references[0], templateName);
				((ArchiveOperation) operation).l();
			} else if (!isResource) {
				// Plain resources are resolved in order. Text returned by context.d is parsed
				// directly. Otherwise a file for which FileInfoProvider.a() holds is compiled and
				// validated. Otherwise a compiled resource found through LP is loaded lazily.
				// Otherwise a ScriptProcessor on the reference is validated.
				string content = context.d(references[0]);
				if (content != null) {
					operation = new ScriptProcessor((string)null);
					((ScriptProcessor) operation).Parse(templateName, references[0],
							content, (string) null,
							(string) null);
				} else if (new FileInfoProvider(references[0]).a()) {
					operation = NameCheck.M(templateName) ? new ScriptProcessor(references[0])
					: new ScriptProcessor(references[0], templateName);
					((ScriptProcessor) operation).Validate();
				} else {
					string path = NameCheck.Mr(references[0]);
					if (context.p().LP(CodeWriter.d(path) + "." + CodeWriter.r(path), 5) != null) {
						operation = new FileSourceOperation(path, templateName);
					} else {
						operation = NameCheck.M(templateName) ? new ScriptProcessor(references[0])
						: new ScriptProcessor(references[0], templateName);
						((ScriptProcessor) operation).Validate();
					}
				}
			} else {
				operation = new ScriptProcessor((string)null);
				((ScriptProcessor) operation).Parse((string)null, references[0], NameCheck.l(references[0]), (string)null, (string)null);
			}
		}
		public ImportOperation(ExecutionContext context, string resource)
			: this(context, resource, (string)null) {
		}
		/// <summary>
		/// Rebuilds only inputs from source plus the suffix; references keep the values the
		/// constructor set.
		/// </summary>
		public void SetSuffix(string value) {
			inputs = new CallParams();
			NameCheck.T(source + value, inputs, (string[]) null);
		}
		/// <summary>
		/// With pushArguments the child takes the caller's bqa and Tj values and hands its own back
		/// in the finally block, so this also happens when execution fails.
		/// </summary>
		public virtual void Run(ExecutionContext context, bool pushArguments) {
			EnsureLoaded(context);
			ByteSink argumentStack = null;
			ByteSink frame = null;

			outputs = context.M();
			arguments = context.i();
			responseSink = context.K();
			variables = context.V();
			this.currentContext = context;
			// Pushes the script's root element; the matching b() in finally keeps that stack
			// balanced even when execution throws.
			this.currentContext.bpt.bjm.cw(operation.GetRootElement());
			if (pushArguments) {
				// push the new argument stack
				argumentStack = context.bqa;
				frame = context.Tj();
			}
			// The child is created with this object as its sink, so rows it emits arrive at Emit.
			ExecutionContext child = this.currentContext.p(this, argumentStack, frame);
			child.bpt = this.currentContext.bpt;
			// Only variables named in bpt.G are copied from the caller's bpw into the child, and
			// only when their value is non-null.
			for (int i = 0; i < child.bpt.G.g(); i++) {
				string key = (string)this.currentContext.bpt.G.g(i);
				if (this.currentContext.bpw.q(key) != null) {
					child.bpw.q(key, this.currentContext.bpw.q(key));
				}
			}
			if (references[1] != null) {
				child.bpt.o = references[1];
			}
			// The child's "_input" receives the factored-out inputs first and then the caller's
			// arguments.
			CallParams input = child.u("_input");
			input.Ov(inputs);
			input.Ov(arguments);
			child.Te();
			child.bpy = context.bpy;
			// Reset per run so rows from an earlier run are never passed to the cache.
			pendingRows = new NodeList();
			try {
				operation.Execute(child);
				if (pendingRows != null && pendingRows.g() > 0) {
					operation.GetRootElement().GetCache().yA(context, pendingRows);
				}
			} finally {
				if (emitted) {
					this.currentContext.TT();
				}
				this.currentContext.bpt.bjm.b();
				if (pushArguments) {
					context.bqa = child.bqa;
					context.mt(child.Tj());
				}
			}
		}
		/// <summary>
		/// Runs during the child's execution. The caller's outputs are filled from row through OQ
		/// and yS, and the current variables are merged unless they are the same object. The
		/// caller's sink then receives the caller's context and outputs, not the child's.
		/// </summary>
		public virtual void Emit(ExecutionContext context, CallParams row) {
			outputs.OQ(null);
			outputs.yS(row, false);
			CallParams current = context.e();
			CallParams contextVariables = context.V();
			if (current != contextVariables) {
				current.Ov(contextVariables);
			}
			this.currentContext.mo(current);
			emitted = true;
			responseSink.Emit(this.currentContext, outputs);
			outputs.OQ(null);
			if (operation.GetRootElement() != null && operation.GetRootElement().GetCache() != null) {
				ResponseCache cache = operation.GetRootElement().GetCache();
				// While the cache is collecting, the first entry added is a copy of the caller's
				// variables, followed by a copy of each row; two rows leave three entries.
				if (!cache.V() && cache.o) {
					if (pendingRows.g() == 0) {
						pendingRows.Add((object)CallParams.X(variables, false));
					}
					pendingRows.Add((object)CallParams.X(row, false));
				}
			}
		}
		public ServiceInfo GetResult(ExecutionContext context) {
			EnsureLoaded(context);
			ServiceInfo result = operation.GetRootElement().e();
			return result;
		}

		/// <summary>
		/// make sure that a compiled source is loaded before it is used.
		/// </summary>
		/// <param name="context">Runtime context</param>
		private void EnsureLoaded(ExecutionContext context) {
			FileSourceOperation fileSource;
			// Only FileSourceOperation loads lazily; other operations are ready after
			// construction, and an already loaded source is not loaded again.
			if (operation is FileSourceOperation) {
				fileSource = (FileSourceOperation) operation;
				if (!fileSource.IsLoaded()) {
					fileSource.Load(context);
				}
			}
		}
	}
}
