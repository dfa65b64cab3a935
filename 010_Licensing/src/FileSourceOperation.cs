/*
 * Wraps a compiled script so that it is looked up by resource name only when first needed. Load
 * fetches the handler from the context and labels its root element, after which GetRootElement and
 * Execute delegate to it. Load must run before those calls, which ImportOperation.EnsureLoaded
 * arranges.
 */
namespace Licensing {
	/// <summary>
	/// A compiled script source that is resolved and loaded on first use.
	/// </summary>
	internal sealed class FileSourceOperation : IRequestHandler {
		private string resourceName;
		private string fileName;
		private string templateName;
		private IRequestHandler handler = null;

		public FileSourceOperation(string fileName, string templateName) {
			this.fileName = fileName;
			this.templateName = templateName;
			this.resourceName = CodeWriter.d(fileName) + "." + CodeWriter.r(fileName);
		}

		public bool IsLoaded() {
			return handler != null;
		}

		public void Load(ExecutionContext context) {
			handler = context.mh(this.resourceName);
			Configure(context, handler, templateName, fileName);
		}

		public ScriptBlock GetRootElement() {
			return handler.GetRootElement();
		}

		public void Execute(ExecutionContext context) {
			handler.Execute(context);
		}

		/// <summary>
		/// Tags the root element with the part of the resolved path before its last '/', or with an
		/// empty tag when that slash is absent or at position 0. If resolution throws, the
		/// exception is ignored and the values held at that point are applied.
		/// </summary>
		public static void Configure(ExecutionContext context, IRequestHandler target, string tag, string path) {
			try {
				path = NameCheck.Mu(NameCheck.K(context, tag, path));
				int index = path.LastIndexOf('/');
				if (index > 0) {
					tag = StringUtil2.i(path, 0, index);
				} else {
					tag = "";
				}
			} catch (System.Exception) {
			}
			target.GetRootElement().SetTag(tag);
			target.GetRootElement().SetPath(path);
		}
	}
}
