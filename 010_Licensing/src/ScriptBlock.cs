/*
 * Implements a nested script section of a request-handling template: it parses its attributes,
 * collects typed child nodes, and either runs them at request time or emits equivalent source
 * code. At run time, Execute2 passes control down through single-child wrappers and then calls
 * HandleRequest. HandleRequest checks access, HTTP method and operation, serves info requests,
 * then runs the cache, input binding, the children or an external language operation, the catch
 * blocks and the finally node, in that order. The code-generation methods follow the same
 * single-child delegation and mirror that structure for three writer kinds. AddChild must have
 * filled the info, cache, allow, catch, finally and include state before any run or generation
 * starts.
 */
namespace Licensing {
    internal sealed class ScriptBlock: IReportSink, IWriteDispatcher {
        /// <summary>
        /// The parsed element this block wraps; it stays null only when the parameterless
        /// constructor is used.
        /// </summary>
        private  ElementNode element;

        /// <summary>
        /// Qualified tag name, used as the source name in every MappingException and as the prefix
        /// for the "restrict", "info", "cache", "finally", "connector" and "defaultprefix" names.
        /// </summary>
        private  string tagName = null;

        /// <summary>
        /// At most one cache child; AddChild rejects a second one. HandleRequest consults it before
        /// running and reports success or failure to it afterwards.
        /// </summary>
        private  ResponseCache cache = null;

        /// <summary>
        /// Catch elements in the order they were added; HandleException tries them in this order
        /// and stops at the first one that reports the error caught.
        /// </summary>
        private  NodeList catchBlocks = new NodeList();

        /// <summary>
        /// Include text keyed by language; content from several includes for the same language is
        /// joined in the order the includes were added.
        /// </summary>
        private  OrderedMap includes = new OrderedMap();

        /// <summary>
        /// Turned false by HandleRequest when it has to build a default info, which makes it skip
        /// input binding because no inputs were declared.
        /// </summary>
        private  bool infoDeclared = true;

        /// <summary>
        /// "*" means any operation; any other value limits a nested block to the call whose path
        /// equals it (see the operation filter in HandleRequest).
        /// </summary>
        public string Operation = "*";

        /// <summary>
        /// Inline code taken from a "js" or "python…" attribute; when it is set, it replaces the
        /// text of the print children as the code sent to the language operation.
        /// </summary>
        private  string scriptCode = null;

        /// <summary>
        /// Nested script blocks from AddChild, used to gather the method lists of nested blocks
        /// into the info.
        /// </summary>
        public NodeList Children = new NodeList();

        /// <summary>
        /// When non-null, the block runs as external code through a language operation instead of
        /// running its children directly.
        /// </summary>
        public string Language = null;

        /// <summary>
        /// Access rules; HandleRequest grants access if any one of them matches, and an empty list
        /// grants access.
        /// </summary>
        private  NodeList allowDirectives = new NodeList();

        /// <summary>
        /// Comma-separated allowed HTTP methods, lowercased by the constructor; null means every
        /// method is accepted.
        /// </summary>
        private  string methods = null;

        /// <summary>
        /// Declared info from AddChild, or a default built by HandleRequest on first run.
        /// </summary>
        private  ServiceInfo info = null;

        private  FinallyNode finallyNode = null;

        private  string path = null;

        private  string tag = null;

        /// <summary>
        /// These three delegates, when non-null, replace the element-driven behaviour of
        /// ExecuteChildren, ExecuteFinally and HandleException.
        /// </summary>
        private  ItemAction executeHandler = null;

        private  ItemAction finallyHandler = null;

        private  FilterDelegate exceptionHandler = null;

        /// <summary>
        /// Builds a block with no element, so path, attributes and children stay unset and only the
        /// tag name comes from ScriptTag.
        /// </summary>
        public ScriptBlock() {
            this.tagName = ScriptTag.ResolveName("");
        }

        /// <summary>
        /// Reads the attributes of c into the fields and throws a MappingException on an unknown
        /// attribute name, so a misspelt attribute fails at parse time.
        /// </summary>
        public ScriptBlock(ElementNode c) {
            NodeList attributes;
            PIN iterator;
            AttributeNode attribute;
            string name;
            string value;
            element = c;
            this.tagName = ScriptTag.GetQualifiedName(c);
            this.path = this.element.bzz.cbb;
            // A block whose element.J() is non-null is accepted only when the object built for
            // that node is itself a ScriptBlock; otherwise the constructor throws "can not be used
            // here".
            if (this.element.J() != null) {
                ElementFactory.Create(this.element.J());
                if (!(this.element.J().u is ScriptBlock)) {
                    throw new MappingException(this.GetTagName(), this.GetTagName() + " can not be used here.", this.element);
                }
            }
            int i = 0;
            attributes = this.element.l;
            iterator = attributes.Y();
            while (iterator.cm()) {
                attribute = (AttributeNode)iterator.OZ();
                name = attribute.q();
                value = attribute.u();
                // The tests run in this order, so a name starting with "lang" is handled before
                // the exact "js" test and any "python…" prefix. For example, lang="js" sets only
                // Language, while js="…" sets both the code and Language.
                if (StringUtil2.e(name, "method")) {
                    methods = value.ToLower();
                } else if (name.StartsWith("lang")) {
                    Language = value;
                } else if (name.Equals("js")) {
                    scriptCode = value;
                    Language = "js";
                } else if (name.StartsWith("python")) {
                    scriptCode = value;
                    // For the python case, Language takes the whole attribute name (for example
                    // "python3"), and HandleRequest later turns it into an operation name.
                    Language = name;
                } else if (StringUtil2.e(name, "operation")) {
                    Operation = value;
                } else {
                    throw new MappingException(this.GetTagName(), "Unknown attribute \"" + name + "\".", this.element);
                }
                ++i;
            }
            // If a cache is present, it is handed to every nested block that has none; this block
            // then drops its own reference whenever at least one child was visited.
            if (cache != null) {
                i = 0;
                while (i < Children.g()) {
                    ScriptBlock child = (ScriptBlock)Children.p(i);
                    if (child.cache == null) {
                        child.cache = cache;
                    }
                    ++i;
                }
                if (i > 0) {
                    cache = null;
                }
            }
        }

        /// <summary>
        /// Only directives whose L is 0 are kept, and any other directive is dropped without
        /// notice.
        /// </summary>
        public void AddAllowDirective(AllowDirective k) {
            if (k.L == 0) {
                allowDirectives.n(k);
            }
        }

        /// <summary>
        /// Pass-through wrappers, meaning a block with no info and exactly one script child, hand
        /// the whole call to that child, so only the innermost block registers itself with the
        /// context.
        /// </summary>
        public void Execute2(ExecutionContext m) {
            ScriptBlock delegateScript = GetSingleChildScript();
            if (delegateScript != null) {
                delegateScript.Execute2(m);
            } else {
                // Calls to m.o(this) and m.J(this) are paired by the finally clause, so the
                // context's bookkeeping stays balanced even when HandleRequest throws.
                m.mg(this.element.bzw);
                m.o(this);
                try {
                    HandleRequest(this, m);
                } catch (LogException error) {
                    m.M(this, error);
                    throw;
                } finally {
                    m.J(this);
                }
            }
        }

        /// <summary>
        /// Runs one block for one request. Any of the early returns below (method mismatch,
        /// operation mismatch, info request) leaves the method before the try, so neither the cache
        /// nor the finally node runs in those cases.
        /// </summary>
        public static void HandleRequest(ScriptBlock script, ExecutionContext context) {
            bool accessGranted, allRulesMet;
            string deniedMessage, detail;
            PIN iterator;
            AllowDirective directive;
            IConfigSection requestContext;
            string currentPath, httpMethod;
            string[] allowedMethods;
            bool methodAllowed;
            int index;
            string methodList;
            int childIndex;
            ScriptBlock child;
            string format;
            ServiceInfo defaultInfo;
            CallParams inputValues;
            CallParams input;
            CallParams parameters;
            string name;
            string value;
            System.Exception error;
            LogException wrapped;
            string operationName;
            CharBuffer code;
            NodeList childNodes;
            ElementNode childNode;
            PrintDirective print;
            string text;
            CallParams callParams;
            CallParams contextParams;
            // With no declared info, a default info is created here; infoDeclared is cleared so
            // input binding is skipped further down.
            if (script.info == null) {
                script.info = new ServiceInfo(script.GetTagName(), NameCheck.T(script.path));
                script.info.bpo = true;
                script.infoDeclared = false;
            }
            if (script.info.bpc == null || script.info.bpc.Equals("")) {
                script.info.bpc = NameCheck.T(script.path);
            }
            // The info is stored under the normalised path only if no entry exists yet, so the
            // first block to run for a path keeps its entry.
            if (context.bpt.t.q((object)NameCheck.T(script.path)) == null) {
                context.bpt.t.q((object)NameCheck.T(script.path), (object)script.info);
            }
            accessGranted = true;
            allRulesMet = true;
            // Access starts as denied as soon as any allow directive exists, and the loop then
            // turns it back to granted on the first directive whose q(context) is true.
            if (script.allowDirectives.g() > 0) {
                accessGranted = false;
            }
            deniedMessage = "";
            detail = "";
            iterator = script.allowDirectives.Y();
            while (iterator.cm()) {
                directive = (AllowDirective)iterator.OZ();
                if (directive.q(context)) {
                    accessGranted = true;
                    break;
                }
                // Messages from the directives that failed are recorded as the loop goes, a later
                // one replacing an earlier one, and they become the text of the denial.
                if (!NameCheck.M(directive.M())) {
                    deniedMessage = directive.M();
                }
                if (!NameCheck.M(directive.i())) {
                    detail = directive.i();
                }
            }
            // This is a separate pass that checks the R flag of every directive. One false flag is
            // enough to trigger the 401 handling below, even when access was granted.
            iterator = script.allowDirectives.Y();
            while (iterator.cm()) {
                directive = (AllowDirective)iterator.OZ();
                if (!directive.R) {
                    allRulesMet = false;
                    break;
                }
            }
            requestContext = RequestContext.q();
            if (!accessGranted) {
                // When a response is available, the denial is split on requestContext.g() and b():
                // if g() is null or b() is false, the path below throws AccessException, otherwise
                // it sets 403 and names the user.
                if (requestContext != null && requestContext.O() != null) {
                    if (requestContext.g() == null || !requestContext.b()) {
                        // The 418 status is applied only when the response already carries a
                        // status of 400 or above other than 401. A status below 400, or exactly
                        // 401, is left unchanged.
                        if (requestContext.O().L() >= 400 && requestContext.O().L() != 401) {
                            requestContext.O().f(418, "Access denied. " + deniedMessage);
                        }
                        throw new AccessException(new MappingException(KeywordNamespace.Qualify(script.GetTagName(), "restrict"), "Authentication is required for access to this resource. " + deniedMessage, script.element));
                    } else {
                        requestContext.O().f(403, "Forbidden.");
                        throw new MappingException(KeywordNamespace.Qualify(script.GetTagName(), "restrict"), "User [" + (NameCheck.M(requestContext.g()) ? "No User" : requestContext.g()) + "] is not allowed to access to this resource. " + deniedMessage, script.element);
                    }
                }
                // This is reached only when there is no request context or no response object, so
                // the denial is raised without touching any status.
                throw new MappingException(KeywordNamespace.Qualify(script.GetTagName(), "restrict"), "This user is not allowed access to the requested resource." + deniedMessage, script.element);
            }
            if (!allRulesMet) {
                currentPath = "";
                if (requestContext != null && requestContext.V() != null) {
                    currentPath = NameCheck.T(requestContext.V().X()).ToLower();
                    // The 401 is set only when this block's own path equals the requested path,
                    // compared in lowercase. Execution then goes on past this point.
                    if (NameCheck.T(script.path.ToLower()).Equals(currentPath)) {
                        requestContext.O().f(401, "Access denied");
                        requestContext.O().e();
                    }
                }
            }
            httpMethod = context.V().d("");
            // The allowed list is compared with Equals, which is case-sensitive, against the
            // lowercase stored methods. For example, with methods "get,post", "post" runs the
            // block and "put" returns quietly without any error.
            if (script.methods != null && httpMethod != null) {
                allowedMethods = TextEncoding2.o(script.methods, ",", true, false);
                methodAllowed = false;
                index = 0;
                while (index < allowedMethods.Length) {
                    if (allowedMethods[index].Equals(httpMethod)) {
                        methodAllowed = true;
                    }
                    ++index;
                }
                if (!methodAllowed) {
                    return;
                }
            }
            // When the ExpressionUtil.qV test on the info's method list passes, the list is
            // rebuilt from the nested blocks. For example, children with "get" and "post" give
            // "get, post", and children without methods are skipped.
            if (ExpressionUtil.qV(script.info.K())) {
                methodList = "";
                childIndex = 0;
                while (childIndex < script.Children.g()) {
                    child = (ScriptBlock)script.Children.p(childIndex);
                    if (child.methods != null && !child.methods.Equals("")) {
                        if (!methodList.Equals("")) {
                            methodList += ", ";
                        }
                        methodList += child.methods;
                    }
                    ++childIndex;
                }
                script.info.J(methodList);
            }
            // A nested block whose element.J() node is not the qualified "connector" element runs
            // only when Operation is "*" or equals the block's path; otherwise it returns.
            if (script.element != null && script.element.J() != null && !script.element.J().h().Equals(KeywordNamespace.Qualify(script.GetTagName(), "connector")) && !script.Operation.Equals("*") && !script.path.Equals(script.Operation)) {
                return;
            }
            // An info request is answered by rendering the info, not by running the block, and J
            // is cleared so nested blocks in the same call run normally.
            if (context.bpt.J != null && context.bpt.J.Equals("info")) {
                if (script.info != null) {
                    script.info.u(context);
                } else {
                    format = context.bpt.i;
                    if (format != null && (format.Equals("iqy") || format.Equals("wsdl"))) {
                        defaultInfo = new ServiceInfo(script.GetTagName(), "rsbscript");
                        defaultInfo.u(context);
                    } else {
                        throw new MappingException(script.GetTagName(), "Info is not available for the called operation.", script.element);
                    }
                }
                context.bpt.J = null;
                return;
            }
            try {
                // A cache that reports V() true after Execute2 ends the run early; the finally
                // clause still runs ExecuteFinally.
                if (script.cache != null) {
                    script.cache.Execute2(context);
                    if (script.cache.V()) {
                        return;
                    }
                }
                if (script.infoDeclared) {
                    inputValues = null;
                    // Paths ending in ".rsd" or ".rsc" read their inputs through info.p, and every
                    // other path uses info.M.
                    if (script.path != null && (script.path.EndsWith(".rsd") || script.path.EndsWith(".rsc"))) {
                        inputValues = script.info.p(context.i(), context);
                    } else {
                        inputValues = script.info.M(context.i(), context);
                    }
                    input = context.u("_input");
                    parameters = context.V();
                    index = 0;
                    // Each name in info.A is paired by index with the value at the same index in
                    // info.bpb and set on the context parameters, so the two lists must have the
                    // same length.
                    while (index < script.info.A.g()) {
                        name = (string)script.info.A.p(index);
                        value = (string)script.info.bpb.p(index);
                        parameters.yH(name, value);
                        ++index;
                    }
                    // When TU().P is set, the "_input" item is reset before the new values are
                    // merged into it.
                    if (context.TU().P) {
                        input.OQ(null);
                        input.OU();
                    }
                    input.Ov(inputValues);
                }
                if (script.Language == null) {
                    // Direct execution: a RsbBreakSignal ends the children without error, and any
                    // other exception goes to the catch blocks, non-LogExceptions first being
                    // wrapped as a "system" LogException.
                    try {
                        script.ExecuteChildren(context);
                    } catch (RsbBreakSignal) {
                    } catch (LogException logError) {
                        script.HandleException(logError, context);
                    } catch (System.Exception caught) {
                        error = caught;
                        wrapped = new LogException("system", ExceptionText.e(error));
                        script.HandleException(wrapped, context);
                    }
                } else {
                    if (script.element == null) {
                        throw new LogException(script.GetTagName(), "Compiled script doesn't support language attribute.");
                    }
                    operationName = script.Language;
                    // An operation name without a dot gets "Execute" appended, so "js" becomes
                    // "jsExecute", while a dotted name is used as given.
                    if (script.Language.IndexOf('.') == -1) {
                        operationName = script.Language + "Execute";
                    }
                    code = new CharBuffer();
                    // Include text comes first, with that of enclosing script blocks placed before
                    // this block's own, and the script body is appended after it.
                    script.AppendIncludes(code, script.Language);
                    childNodes = script.element.n();
                    // Without an inline code attribute, the body is the literal text of the print
                    // children in document order; child nodes of any other kind contribute
                    // nothing.
                    if (script.scriptCode == null || script.scriptCode.Equals("")) {
                        iterator = childNodes.Y();
                        while (iterator.cm()) {
                            childNode = (ElementNode)iterator.OZ();
                            if (childNode.u is PrintDirective) {
                                print = (PrintDirective)childNode.u;
                                print.IsLiteral = true;
                                text = PrintDirective.RenderText(print, null);
                                code.cw(text);
                            }
                        }
                    } else {
                        code.cw(script.scriptCode);
                    }
                    callParams = new CallParams();
                    // The code travels under the tag name as key, next to the file and default
                    // prefix. The context parameters are merged in last.
                    callParams.yB(script.GetTagName(), code.ToString());
                    callParams.yB("_rsbfile", context.bpt.M);
                    if (script.info != null) {
                        callParams.yB(KeywordNamespace.Qualify(script.GetTagName(), "defaultprefix"), script.info.a());
                    }
                    contextParams = context.V();
                    callParams.Ov(contextParams);
                    context.G(operationName, null, null, null, callParams);
                }
                // The cache receives yL with null on success and with the exception on failure,
                // which is then rethrown unchanged.
                if (script.cache != null) {
                    script.cache.yL(context, null);
                }
            } catch (System.Exception failure) {
                if (script.cache != null) {
                    script.cache.yL(context, failure);
                }
                throw;
            } finally {
                script.ExecuteFinally(context);
            }
        }

        /// <summary>
        /// Runs each child node's object as an IReportSink in document order and skips null ones; a
        /// block without an element does nothing.
        /// </summary>
        protected internal void ExecuteChildren(ExecutionContext k) {
            NodeList childNodes;
            PIN iterator;
            ElementNode childNode;
            IReportSink directive;
            if (executeHandler != null) {
                executeHandler(k);
            } else {
                if (this.element == null) {
                    return;
                }
                childNodes = this.element.n();
                iterator = childNodes.Y();
                while (iterator.cm()) {
                    childNode = (ElementNode)iterator.OZ();
                    directive = (IReportSink)childNode.u;
                    if (directive != null) {
                        directive.Execute2(k);
                    }
                }
            }
        }

        protected internal void ExecuteFinally(ExecutionContext d) {
            if (finallyHandler != null) {
                finallyHandler(d);
            } else if (finallyNode != null) {
                finallyNode.Execute2(d);
            }
        }

        /// <summary>
        /// Returns true when a catch block handles the error; otherwise the same LogException is
        /// thrown again, so callers never see false from this path.
        /// </summary>
        protected internal bool HandleException(LogException error, ExecutionContext context) {
            bool caught;
            int k;
            CatchElement catchBlock;
            bool result;
            if (exceptionHandler != null) {
                return exceptionHandler(error, context);
            }
            caught = false;
            k = 0;
            while (k < catchBlocks.g()) {
                catchBlock = (CatchElement)catchBlocks.p(k);
                // Each catch block gets the pending error before it executes, so it can decide in
                // IsCaught whether it matched.
                catchBlock.SetPendingException(error);
                catchBlock.Execute2(context);
                if ((caught = catchBlock.IsCaught())) {
                    break;
                }
                k++;
            }
            if (!caught) {
                throw error;
            }
            result = true;
            return result;
        }

        /// <summary>
        /// Recurses first through the ScriptBlock attached to element.J(), so the outermost include
        /// text for the language ends up at the start of the buffer.
        /// </summary>
        private void AppendIncludes(CharBuffer buffer, string language) {
            ElementNode parentNode;
            ScriptBlock parent;
            if (this.element.J() != null) {
                parentNode = this.element.J();
                if (parentNode.u != null && (parentNode.u is ScriptBlock)) {
                    parent = (ScriptBlock)parentNode.u;
                    parent.AppendIncludes(buffer, language);
                }
            }
            if (includes.q((object)language) != null) {
                buffer.cw((string)includes.q((object)language));
            }
        }

        /// <summary>
        /// Follows single-script-child wrappers only while this block has no cache of its own; a
        /// wrapper that holds a cache returns it directly.
        /// </summary>
        public ResponseCache GetCache() {
            NodeList childNodes;
            ScriptBlock child;
            if (this.element == null) {
                return null;
            }
            childNodes = this.element.n();
            if (cache == null && childNodes.g() == 1 && (((ElementNode)childNodes.p(0)).u is ScriptBlock)) {
                child = (ScriptBlock)((ElementNode)childNodes.p(0)).u;
                return child.GetCache();
            }
            return cache;
        }

        /// <summary>
        /// Wrappers without info return their only child's info. Otherwise the info's method list
        /// is replaced with the joined methods of the nested blocks on every call, so it stays in
        /// step with Children.
        /// </summary>
        public ServiceInfo GetInfo() {
            NodeList childNodes;
            ScriptBlock child;
            string methodList;
            int q;
            ScriptBlock nested;
            if (this.element != null) {
                childNodes = this.element.n();
                if (this.info == null && childNodes.g() == 1 && (((ElementNode)childNodes.p(0)).u is ScriptBlock)) {
                    child = (ScriptBlock)((ElementNode)childNodes.p(0)).u;
                    return child.GetInfo();
                }
                methodList = "";
                q = 0;
                while (q < Children.g()) {
                    nested = (ScriptBlock)Children.p(q);
                    if (nested.methods != null && !nested.methods.Equals("")) {
                        if (!methodList.Equals("")) {
                            methodList += ", ";
                        }
                        methodList += nested.methods;
                    }
                    ++q;
                }
                if (this.info != null) {
                    this.info.J(methodList);
                }
            }
            return this.info;
        }

        public string GetPath() {
            return this.path;
        }

        /// <summary>
        /// Sorts a child node by the type of its object. Catch, info, cache, allow and finally
        /// children are also passed to element.TB, while script and include children are not.
        /// </summary>
        public void AddChild(ElementNode i) {
            if (i.u is CatchElement) {
                this.element.TB(i);
                catchBlocks.n(i.u);
            } else if (i.u is InfoNode) {
                if (this.info == null) {
                    this.info = ((InfoNode)i.u).Y();
                    // An info that carries bpn or f adds an allow directive built from them, with
                    // this block's path as its origin. If both fail NameCheck.M, no directive is
                    // added.
                    if (!(this.info == null || NameCheck.M(this.info.bpn) && NameCheck.M(this.info.f))) {
                        AddAllowDirective(new AllowDirective(this.info.bpn, this.info.f, this.GetOrigin()));
                    }
                } else {
                    throw new MappingException(this.GetTagName(), KeywordNamespace.Qualify(this.GetTagName(), "info") + " can not be repeated within a " + this.GetTagName() + " section.", this.element);
                }
                this.element.TB(i);
            } else if (i.u is ScriptBlock) {
                ScriptBlock o = (ScriptBlock)i.u;
                Children.n(o);
            } else if (i.u is ResponseCache) {
                if (cache == null) {
                    cache = (ResponseCache)i.u;
                } else {
                    throw new MappingException(this.GetTagName(), KeywordNamespace.Qualify(this.GetTagName(), "cache") + " can not be repeated within a " + this.GetTagName() + " section.", this.element);
                }
                this.element.TB(i);
            } else if (i.u is AllowDirective) {
                this.AddAllowDirective((AllowDirective)i.u);
                this.element.TB(i);
            } else if (i.u is FinallyNode) {
                if (finallyNode == null) {
                    finallyNode = (FinallyNode)i.u;
                } else {
                    throw new MappingException(this.GetTagName(), KeywordNamespace.Qualify(this.GetTagName(), "finally") + " can not be repeated within a " + this.GetTagName() + " section.", this.element);
                }
                this.element.TB(i);
            } else if (i.u is IncludeTag) {
                // Include content is gathered per language; a null language or null content is
                // ignored. For example, two "js" includes with "a" and "b" are stored as "ab".
                IncludeTag c = (IncludeTag)i.u;
                string q = c.GetLanguage();
                if (q != null) {
                    string k = c.ReadContent();
                    if (k != null) {
                        if (includes.ContainsKey((object)q)) {
                            includes.q((object)q, (object)((string)includes.q((object)q) + k));
                        } else {
                            includes.q((object)q, (object)k);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// A block counts as a pass-through wrapper only when it has no info and exactly one child
        /// node, and that child holds a ScriptBlock. Execution and all code writers delegate to
        /// that child.
        /// </summary>
        private ScriptBlock GetSingleChildScript() {
            NodeList childNodes = this.element.n();
            ScriptBlock child;
            if (this.info == null && childNodes.g() == 1 && (((ElementNode)childNodes.p(0)).u is ScriptBlock)) {
                child = (ScriptBlock)((ElementNode)childNodes.p(0)).u;
                return child;
            } else {
                return null;
            }
        }

        public string GetTagName() {
            return this.tagName;
        }

        /// <summary>
        /// The type tests run in this order, so a writer that is a CSharpWriter2 always gets
        /// GenerateRoot even if it also matches a later type. Other writers only receive the tag
        /// name.
        /// </summary>
        public void GenerateCode(CodeWriter c) {
            if (c is CSharpWriter2) {
                this.GenerateRoot((CSharpWriter2)c);
            } else if (c is CSharpWriter) {
                this.GenerateCSharp((CSharpWriter)c);
            } else if (c is JavaWriter) {
                this.GenerateJava((JavaWriter)c);
            } else {
                c.o(this.GetTagName());
            }
        }

        /// <summary>
        /// Emits the root object: a constructor call with the tag attributes, then the optional
        /// body delegates, file and directory setters, info, cache and allow directives, and
        /// finally the Exec call.
        /// </summary>
        private void GenerateRoot(CSharpWriter2 writer) {
            ScriptBlock par = GetSingleChildScript();
            string rootName;
            NodeList childNodes;
            if (par != null) {
                par.GenerateRoot(writer);
                return;
            }
            writer.M(GetTagName()).a();
            rootName = writer.o("RSBRootKeyWord",GetTagName(),methods,Language,scriptCode,Operation);
            childNodes = this.element.n();
            // With any body part present, each of the three delegate slots is written, a missing
            // part as a null placeholder, so the positional arguments stay aligned. With no parts
            // at all, a single triple of nulls is written instead.
            if (childNodes.g() > 0 || catchBlocks.g() > 0 || finallyNode != null) {
                writer.T(1).n("/*@*/) {/*@*/").a().X();
                this.WriteExecMethod(writer,true);
                this.WriteExceptionMethod(writer,true);
                this.WriteFinally(writer,true);
                writer.s().n("/*@*/}/*@*//*#)#*/");
            } else {
                writer.T(1).n("/*#, null, null, null#*/)");
            }
            writer.l();
            writer.n(rootName).n(".setFileBeingParsed(getFileBeingParsed())").l();
            writer.n(rootName).n(".setWorkingDirectory(getWorkingDirectory())").l();
            // GetInfo is called before WriteInfo so the info's method list already includes the
            // nested blocks' methods when it is serialised.
            if (this.GetInfo() != null) {
                this.WriteInfo(writer,rootName);
            }
            if (cache != null) {
                this.WriteCache(writer, rootName);
            }
            if (allowDirectives.g() > 0) {
                this.WriteAllowDirectives(writer,rootName);
            }
            writer.q("RSBRootKeyWord.Exec({0}, {1})",rootName,writer.q()).l();
        }

        private void GenerateCSharp(CSharpWriter writer) {
            string[] methodNames;
            int index;
            // For example, methods "get,post" wrap the body in an if that tests "GET" or "POST"
            // without regard to case, and the brace is closed after the body.
            if (!ExpressionUtil.qV(methods)) {
                methodNames = StringUtil2.r(methods, ",");
                if (methodNames != null && methodNames.Length > 0) {
                    writer.n("if (");
                    index = 0;
                    while (index < methodNames.Length) {
                        if (index > 0) {
                            writer.a().n(" || ");
                        }
                        writer.n("Request.HttpMethod.Equals(\""+methodNames[index].ToUpper()+"\", StringComparison.InvariantCultureIgnoreCase)");
                        ++index;
                    }
                    writer.n(") {").a().X();
                }
            }
            // The body is written inline here, so no separate Execute wrapper is produced.
            this.WriteBody(writer,true);
            if (!ExpressionUtil.qV(methods)) {
                writer.s().n("}").a();
            }
        }

        private void GenerateJava(JavaWriter writer) {
            string[] methodNames;
            int index;
            if (!ExpressionUtil.qV(methods)) {
                methodNames = StringUtil2.r(methods, ",");
                if (methodNames != null && methodNames.Length > 0) {
                    writer.n("if (");
                    index = 0;
                    while (index < methodNames.Length) {
                        if (index > 0) {
                            writer.a().n(" || ");
                        }
                        writer.n("request.getMethod().equalsIgnoreCase(\""+methodNames[index].ToUpper()+"\")");
                        ++index;
                    }
                    writer.n(") {").a().X();
                }
            }
            this.WriteJavaBody(writer,true);
            if (!ExpressionUtil.qV(methods)) {
                writer.s().n("}").a();
            }
        }

        /// <summary>
        /// Writes the exec method, or a null placeholder when inline and there are no children. The
        /// CSRF and frame header checks are emitted only for the non-inline override form, and
        /// GenerateRoot always passes inline as true.
        /// </summary>
        public void WriteExecMethod(CSharpWriter2 writer, bool inline) {
            ScriptBlock par = GetSingleChildScript();
            NodeList childNodes;
            string csrfSetting,frameOptions;
            PIN n;
            ElementNode j;
            IReportSink l;
            if (par != null) {
                par.WriteExecMethod(writer, inline);
                return;
            }
            childNodes = this.element.n();
            if (childNodes.g() > 0) {
                if (inline) {
                    writer.n("/*#, delegate#*//*@*/");
                } else {
                    writer.n("/*#override#*/").a();
                }
                writer.n("protected void exec");
                if (inline) {
                    writer.n("/*@*/");
                    writer.d();
                }
                writer.n("(RSBIntContext ");
                writer.b().n(") throws RSBException {").a().X();

                if (!inline) {
                    // The referer check is emitted only when an info exists and its PreventCSRF
                    // setting, defaulting to "true", matches "true". The generated code answers
                    // 403 when the referer is empty or lacks "://" plus the host, and it does so
                    // only for the outermost running script.
                    csrfSetting = this.info != null ? this.info.e("PreventCSRF", "true") : "true";
                    if (this.info != null && StringUtil2.e(csrfSetting, "true")) {
                        writer.n("RSBHttpContext context = WebHttpContext.current();\n    if (context != null && ctx.eitem.executingScript.size() <= 1) {\n      RSBHttpRequest request = context.getRequest();\n      if (request != null) {\n        String referer = request.getHeaderValue(\"referer\");\n        String host = request.getHeaderValue(\"host\");\n        if (CRSBUtils.isNullOrEmpty(referer) || !referer.contains(\"://\" + (host == null ? \"\" : host))) {\n          RSBHttpResponse response = context.getResponse();\n          if (response != null) {\n            response.setStatusCode(403);\n          }\n          return;\n        }\n      }\n    }");
                        writer.a();
                    }
                    frameOptions = this.info != null ? this.info.e("X-Frame-Options", "SAMEORIGIN") : "SAMEORIGIN";
                    // The header is emitted whenever there is no info (as SAMEORIGIN); with an
                    // info it is skipped when the value passes NameCheck.M or equals "Any".
                    if (!(this.info != null && (NameCheck.M(frameOptions) || StringUtil2.e(frameOptions,"Any")))) {
                        writer.n("RSBHttpContext context2 = WebHttpContext.current();\n    if (context2 != null && ctx.eitem.executingScript.size() <= 1) {\n      RSBHttpResponse response = context2.getResponse();\n      response.appendHeader(\"X-Frame-Options\", \"" + frameOptions + "\");\n    }");
                        writer.a();
                    }
                }

                // Directive
                n = childNodes.Y();
                while (n.cm()) {
                    j = (ElementNode)n.OZ();
                    l = (IReportSink)j.u;
                    if (l != null) {
                        l.GenerateCode(writer);
                    }
                }

                writer.s().n("}").a().a();
                if (inline) {
                    writer.o();
                }
            } else if (inline) {
                writer.n("/*#, null#*/");
            }
        }

        /// <summary>
        /// With w set to false, the children are wrapped in an Execute call keyed by the normalised
        /// path; with w set to true, they are written straight into the current scope.
        /// </summary>
        public void WriteBody(CSharpWriter writer, bool w) {
            ScriptBlock par = GetSingleChildScript();
            PIN n;
            ElementNode j;
            IReportSink l;
            if (par != null) {
                par.WriteBody(writer,w);
                return;
            }
            if (!w) {
                writer.n(writer.q()).n(".Execute(\""+NameCheck.T(path)+"\", delegate(RSBContext ").n(writer.d()).n(") {").a().X();
            }
            // Directive
            n = this.element.n().Y();
            while (n.cm()) {
                j = (ElementNode)n.OZ();
                l = (IReportSink)j.u;
                if (l != null) {
                    l.GenerateCode(writer);
                }
            }
            if (!w) {
                writer.o();
                writer.s().n("})").l();
            }
        }

        /// <summary>
        /// This is the Java counterpart of WriteBody: when not inline, it wraps the children in an
        /// anonymous callback class passed to execute.
        /// </summary>
        public void WriteJavaBody(JavaWriter writer, bool inline) {
            ScriptBlock par = GetSingleChildScript();
            PIN n;
            ElementNode j;
            IReportSink l;
            if (par != null) {
                par.WriteJavaBody(writer, inline);
                return;
            }
            if (!inline) {
                writer.n(writer.q()).n(".execute(\""+NameCheck.T(path)+"\", new RSBCallback() {").a().X();
                writer.n("public void callback(RSBContext ").n(writer.d()).n(") throws Exception {").a().X();
            }
            // Directive
            n = this.element.n().Y();
            while (n.cm()) {
                j = (ElementNode)n.OZ();
                l = (IReportSink)j.u;
                if (l != null) {
                    l.GenerateCode(writer);
                }
            }
            if (!inline) {
                writer.o();
                writer.s().n("}").a();
                writer.s().n("})").l();
            }
        }

        /// <summary>
        /// The generated method runs each catch block's code and rethrows the exception when none
        /// set the caught flag. The temporary names are reserved through writer.l and released with
        /// Y at the end.
        /// </summary>
        public void WriteExceptionMethod(CSharpWriter2 writer,bool inline) {
            ScriptBlock par = GetSingleChildScript();
            int i;
            CatchElement catchBlock;
            if (par != null) {
                par.WriteExceptionMethod(writer,inline);
                return;
            }
            if (catchBlocks.g() > 0) {
                if (inline) {
                    writer.n("/*#, delegate#*//*@*/");
                } else {
                    writer.n("/*#override#*/").a();
                }
                writer.n("protected boolean processException");
                if (inline) {
                    writer.n("/*@*/");
                    writer.d();
                }
                writer.n("(RSBException " +writer.l("exr") + ", RSBIntContext ");
                writer.b().n(") throws RSBException {").a().X();
                writer.n("boolean ").n(writer.l("caughtEx")).n(" = false").l();
                // The catch code sits between conditional-compilation markers, while the rethrow
                // and the return below stay outside them.
                writer.n("/*##if !OFFICE365#*/").a();
                i = 0;
                while (i < catchBlocks.g()) {
                    catchBlock = (CatchElement)catchBlocks.p(i);
                    catchBlock.GenerateCode(writer);
                    i++;
                }
                writer.n("/*##endif#*/").a();
                writer.n("if(!").n(writer.V("caughtEx")).n(") throw ").n(writer.V("exr")).l();
                writer.n("return true").l();
                writer.s().n("}").a().a();
                writer.Y("caughtEx");
                writer.Y("exr");
                if (inline) {
                    writer.o();
                }
            } else if (inline) {
                writer.n("/*#, null#*/");
            }
        }

        /// <summary>
        /// Writes execFinally from the finally node, or a null placeholder when inline and no
        /// finally node exists, so that GenerateRoot's third delegate slot is always filled.
        /// </summary>
        public void WriteFinally(CSharpWriter2 writer, bool inline) {
            ScriptBlock par = GetSingleChildScript();
            if (par != null) {
                par.WriteFinally(writer, inline);
                return;
            }
            if (this.finallyNode != null) {
                if (inline) {
                    writer.n("/*#, delegate#*//*@*/");
                } else {
                    writer.n("/*#override#*/").a();
                }
                writer.n("protected void execFinally");
                if (inline) {
                    writer.n("/*@*/");
                    writer.d();
                }
                writer.n("(RSBIntContext ");
                writer.b().n(") throws RSBException {").a().X();
                finallyNode.GenerateCode(writer);
                writer.s().n("}").a().a();
                if (inline) {
                    writer.o();
                }
            } else if (inline) {
                writer.n("/*#, null#*/");
            }
        }

        /// <summary>
        /// The generated info object is filled by deserialising the text from info.p, with
        /// validation on by default and the method list from info.K, and it is then attached to the
        /// root.
        /// </summary>
        private void WriteInfo(CSharpWriter2 writer, string rootName) {
            string infoName;
            if (GetInfo() != null) {
                infoName = writer.o("RSBInfoImpl",this.info.u(),this.info.Y());
                writer.l();
                writer.n(infoName).n(".setDefaultValidate(true)").l();
                writer.n(infoName).n(".deserializeFromString(").s(this.info.p()).n(")").l();
                writer.n(infoName).n(".setMethods(").s(this.info.K()).n(")").l();
                writer.q("{0}.setInfo({1})",rootName,infoName).l();
            }
        }

        private void WriteCache(CSharpWriter2 writer, string rootName) {
            if (cache != null) {
                // The cache writes its own construction expression through W, and that expression
                // is passed to setCache.
                writer.q("{0}.setCache({1})",rootName,cache.W(writer)).l();
            }
        }

        private void WriteAllowDirectives(CSharpWriter2 writer, string rootName) {
            PIN iterator;
            AllowDirective directive;
            // Each allow directive becomes its own addAllowDirective call, kept in list order,
            // since the run-time check grants access on the first match.
            iterator = this.allowDirectives.Y();
            while (iterator.cm()) {
                directive = (AllowDirective)iterator.OZ();
                writer.q("{0}.addAllowDirective({1})",rootName,directive.e(writer)).l();
            }
        }

        public void SetTag(string value) {
            this.tag = value;
        }

        public string GetOrigin() {
            return this.path;
        }

        /// <summary>
        /// A new path is passed on to the cache and to every allow directive, so their checks and
        /// messages use the same path as the block.
        /// </summary>
        public void SetPath(string value)  {
            int index;
            AllowDirective directive;
            this.path = value;
            if (cache != null) {
                cache.M(value);
            }
            if (this.allowDirectives != null) {
                index = 0;
                while (index < allowDirectives.g()) {
                    directive = (AllowDirective)allowDirectives.g(index);
                    directive.Y(value);
                    index++;
                }
            }
        }

        /// <summary>
        /// Shared tag description; the constructors derive tagName from it.
        /// </summary>
        internal static KeywordNamespace ScriptTag = new KeywordNamespace("script", "rsb:script", "api:script", new string[] {  });
    }
}
