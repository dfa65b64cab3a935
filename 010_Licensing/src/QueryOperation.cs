namespace Licensing {
	/// <summary>
	/// Runs a query script and feeds its rows to the response sink of the calling context.
	/// </summary>
	internal sealed class QueryOperation : IJobRunner, IResponseSink {
		/// <summary>
		/// The name of the operation.
		/// </summary>
		private string operationName;
		/// <summary>
		/// The path to the script resource.
		/// </summary>
		private string scriptPath;
		/// <summary>
		/// The compiled script.
		/// </summary>
		private IScriptHost script;
		/// <summary>
		/// The query text as passed in.
		/// </summary>
		private string source = "";
		/// <summary>
		/// An additional fragment appended to the query.
		/// </summary>
		private string suffix = "";
		/// <summary>
		/// Parameters factored out of the query.
		/// </summary>
		private CallParams parameters = new CallParams();
		/// <summary>
		/// The result information created on execution.
		/// </summary>
		private ServiceInfo result = null;
		/// <summary>
		/// The sink that receives emitted rows.
		/// </summary>
		private IResponseSink sink = null;

		/// <summary>
		/// Builds the operation from query text; the script itself is resolved later from the
		/// context, in GetResult or Run.
		/// </summary>
		public QueryOperation(string query) {
			source = query;
			string[] references = new string[1];
			//Factor out any file parameters
			NameCheck.T(query, parameters, references);
			// The first reference factored out of the query names the script resource and also
			// serves as the operation name.
			scriptPath = references[0];
			this.operationName = scriptPath;
		}

		/// <param name="compiled">The compiled script of the query</param>
		public QueryOperation(IScriptHost compiled) {
			script = compiled;
			// Wraps an already compiled script, so Run never reloads it and never reparses the
			// query text.
			scriptPath = NameCheck.r(compiled);
			this.operationName = "RSBOperation";
		}

		/// <summary>
		/// Returns the result information of this operation.
		/// </summary>
		public ServiceInfo GetResult(ExecutionContext context) {
			// Loads the script lazily, so result information can be asked for before the operation
			// is run.
			if (script == null) {
				script = context.z(scriptPath);
			}

			// The result information is created once and reused by Process.
			if (result == null) {
				result = new ServiceInfo(null, this.operationName);

				string name = script.GetName();
				if (name != null) {
					result.d(name);
				}
			}
			return result;
		}

		public void SetSuffix(string value) {
			suffix = value;
		}

		public void Run(ExecutionContext context, bool pushArguments) {
			// Parameters are rebuilt on every run so values left over from an earlier run never
			// leak into this one.
			parameters = new CallParams();
			if (script == null) {
				script = context.z(scriptPath);
			}
			// The suffix only takes effect for an operation built from query text, not for an
			// operation built from a compiled script.
			if (!string.IsNullOrEmpty(source)) {
				NameCheck.T(source + suffix, parameters, (string[])null);
			}
			Process(script, context);
		}

		private void ExecuteScript(IScriptHost host, PLk stack) {
			// An index of -1 means the host has no stored entries and the script is executed
			// normally.
			int index = ConfigStore.d(host);
			if (index != -1) {
				ValueArgs input = new ValueArgs(((ValueArgs)stack.OA()).F().yO("*", true));
				ConfigStore.i(input, index);
				IPropertyBag[] entries = ConfigStore.u(index);
				// Each stored entry is pushed as a row onto the stack instead of running the
				// script.
				for (int i = 0; i < entries.Length; i++) {
					IPropertyBag bag = stack.OP();
					bag.OZ(entries[i]);
					stack.OL();
				}
			} else {
				host.Execute(stack);
			}
		}

		/// <summary>
		/// Executes the script with respect to the passed in context
		/// </summary>
		/// <param name="host"></param>
		/// <param name="context"></param>
		public void Process(IScriptHost host, ExecutionContext context) {
			if (result == null) {
				result = new ServiceInfo(null, this.operationName);
				string name = host.GetName();
				if (name != null) {
					result.d(name);
				}
			}

			// An "info" request returns only the result description and never executes the script.
			if (context.bpt.J != null && context.bpt.J.Equals("info")) {
				result.u(context);
				return;
			}
			parameters.Ov(context.i());
			CallParams data = result.M(parameters, context);
			// Merges the caller parameters into the data unless the result information sets bpj.
			if (!result.bpj) {
				data.Ov(parameters);
			}

			ValueArgs items, outputs, variables;
			CallParams variableParams;
			string path;
			PLk stack = null;
			items = new ValueArgs(data);
			outputs = new ValueArgs(context.M());
			variables = new ValueArgs(context.V());
			variableParams = context.V();
			path = result.a();
			sink = context.K();
			if (!NameCheck.M(path)) {
				outputs.b(path);
			}

			try {
				// "_path" is set only for the duration of this execution and is cleared again in
				// the finally block.
				variableParams.yB("_path", (string)context.bqd.M());
				stack = new PLk(context, items, outputs, variables, (IResponseSink)this);

				ExecuteScript(host, stack);
			}
			catch (System.Exception ex) {
				// Mapping and stop exceptions propagate unchanged; every other failure is rethrown
				// as a LogException tagged with the script path.
				if (ex is MappingException) { throw; }
				if (ex is StopException) { throw; }
				if (ex is LogException) {
					// A LogException that already names its source keeps it; otherwise it is
					// rewrapped with this script as the source.
					if (((LogException)ex).GetSource() == null || ((LogException)ex).GetSource().Length == 0) {
						throw new LogException(NameCheck.g(scriptPath), ((LogException)ex).GetBaseMessage(), ex);
					} else {
						throw;
					}
				} else {
					throw new LogException(NameCheck.g(scriptPath), ex.Message, ex);
				}
			}
			finally {
				variableParams.yB("_path", (NodeList)null);
			}
		}

		public void Emit(ExecutionContext context, CallParams row) {
			// Rows emitted before Process has captured the sink are dropped.
			if (sink != null) {
				CallParams current = context.e();
				CallParams variables = context.V();
				// Copies the context variables into the current parameters so the sink sees them,
				// unless both are the same object.
				if (current != variables) {
					current.Ov(variables);
				}
				sink.Emit(context, row);
			}
		}
	}
}
