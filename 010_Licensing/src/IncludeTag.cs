using System;
using System.IO;
using System.Resources;
namespace Licensing
{
    /// <summary>
    /// Turns an include element into a runnable step: the constructor reads the element's
    /// attributes, execution renders the file name and runs the loaded script, and code generation
    /// emits an equivalent call. Loaded handlers and file text are kept in this instance's cache
    /// for reuse.
    /// </summary>
    sealed class IncludeTag : IReportSink
    {
        /// <summary>
        /// Shared by every instance; its GetQualifiedName result becomes the tag name used in error
        /// messages and in generated code.
        /// </summary>
        internal static KeywordNamespace FileNameResolver = new KeywordNamespace("include", "rsb:include", "api:include", new string[0]);
        private ElementNode element;
        private FormatTemplate fileTemplate;
        private string tagName = null;
        /// <summary>
        /// One map holds two kinds of value: file text keyed by the combined path in ReadContent,
        /// and handlers keyed by the unresolved name in LoadScript. Each reader casts to its own
        /// type.
        /// </summary>
        private OrderedMap cache = new OrderedMap();
        private string language = null;
        private string baseDirectory = null;
        public IncludeTag(ElementNode node)
        {
            this.element = node;
            tagName =FileNameResolver.GetQualifiedName(node);
            baseDirectory = this.element.Source.Directory;
            NodeIterator attributes = this.element.Attributes.GetIterator();
            bool resolveLocal = false;

            while (attributes.HasNext())
            {
                AttributeNode attribute = (AttributeNode) attributes.Next();
               
                string name=attribute.GetName();
                string value=attribute.GetValue();
                // The "file" and "document" prefixes match in any case, so "FileName" sets the
                // template. "resolvelocal" and "language" are case-sensitive prefixes, so
                // "Language" falls through to the unknown-attribute error.
                if (name.ToLower().StartsWith("file") || name.ToLower().StartsWith("document"))
                {
                    fileTemplate = new FormatTemplate(value, this.element);
                }
                else if (name.StartsWith("resolvelocal"))
                {
                    // Only "true", in any case, turns local resolution on; any other value leaves
                    // it off without error.
                    if (value.ToLower().Equals("true"))
                    {
                      
                        resolveLocal=true;
                    }
                }
                else if (name.StartsWith("language"))
                {
                    language = value;
                }
                else
                    throw new MappingException(this.GetTagName(), "Unknown attribute " + name + ".", this.element);
            }
            // A language tag has no other way to name its content, so a missing or empty file
            // template is rejected here rather than later in ReadContent.
            if (language != null && (fileTemplate == null || fileTemplate.ToString().Equals("")))
            {
                throw new MappingException(this.GetTagName(), "The file to be included must be specified when language is set.", this.element);
            }
           
            // Loads the script at construction with no context and the including element's
            // directory, so the compiled cache and context script text are skipped. The result is
            // cached under the raw template text and published as the owner's included root.
            if (resolveLocal==true && language==null && fileTemplate != null)
            {
               IRequestHandler handler = this.LoadScript(null, fileTemplate.ToString(), true);
                if (handler != null)
                {
                    this.element.GetOwner().IncludedRoot = handler.GetRootElement();
                }
            }

        }
        /// <summary>
        /// Tags with a language do nothing here. EnterTag and LeaveTag stay paired through the
        /// finally block, and a LogException is reported to the context before it is rethrown.
        /// </summary>
        public void Execute2(ExecutionContext context)
        {
            if (language != null)
                return;
            context.SetLineNumber(this.element.LineNumber);
            context.EnterTag(this);
            try
            {
                IncludeTag.IncludeFile(this, context);
            }
            catch (LogException ex)
            {
                context.HandleError(this, ex);
                throw;
            }
            finally
            {
                context.LeaveTag(this);
            }
        }
        public static void IncludeFile(IncludeTag tag, ExecutionContext context)
        {
            // Repeated here because this static method can be called without going through
            // Execute2.
            if (tag.language != null)
                return;
            // The template is rendered for each call, so different renders load and cache
            // different scripts.
            IRequestHandler handler = tag.LoadScript(context, tag.fileTemplate.Render(context), false);
            if (handler != null)
            {
                // At 200 entries the check passes and a 201st root is pushed; at 201 entries it
                // throws.
                if ((context.Script.IncludeStack.Count()) > 200)//maximum 200 compiled scripts to protect against infinite recursive call.
                    throw new MappingException(tag.GetTagName(), "Unable to include file because scripts circular references.", tag.element);
                // The pop in finally restores the depth even when the included script throws, so
                // later includes are not counted against the limit.
                context.Script.IncludeStack.Push(handler.GetRootElement());
                try
                {
                    handler.Execute(context);
                }
                finally
                {
                    context.Script.IncludeStack.Pop();
                }
            }
        }
        public string GetLanguage()
        {
            return language;
        }
        /// <summary>
        /// Uses the unrendered template text joined to the element's source directory. The text is
        /// read once per path and then served from the cache, and read failures are rethrown as
        /// MappingException with the cause described.
        /// </summary>
        public string ReadContent()
        {
            string path = NameCheck.CombinePath(null, baseDirectory, fileTemplate.ToString());

            if (cache.ContainsKey(path))
                return (string)cache.Get(path);
            string content = null;
            try
            {
                content = NameCheck.ReadFile(null, path);
            }
            catch (LogException ex)
            {
                throw new MappingException(this.GetTagName(), "Unable to read the file specified in include." + ExceptionText.Describe(ex), this.element);
            }
            cache.Set(path, content);
            return content;
        }
        /// <summary>
        /// Returns the cached handler for the name as given, and returns null for a null or empty
        /// name. For other names it tries a compiled class first and otherwise parses the script.
        /// </summary>
        private IRequestHandler LoadScript(ExecutionContext context, string fileName, bool useBaseDirectory)
        {

            try
            {
                string resolvedName = fileName;
                // The key is taken before any prefix stripping or path resolution, so later calls
                // with the same raw name hit the cache.
                string cacheKey = fileName;
                if (cache.ContainsKey(cacheKey))
                    return (IRequestHandler)cache.Get(cacheKey);
                if (fileName != null && !fileName.Equals(""))
                {
                    string directory = baseDirectory;
                    if (fileName.StartsWith("compiled://"))
                    {
                        fileName = StringUtil2.Substring(fileName, "compiled://".Length);
                    }
                    // A name containing '~' is resolved as a home path and also replaces
                    // resolvedName. Other names are joined to the base directory, while
                    // resolvedName keeps the caller's text.
                    if (fileName.IndexOf('~') != -1)
                        resolvedName = fileName = NameCheck.ResolveHomePath(context, fileName);
                    else if (directory != null)
                        fileName = NameCheck.CombinePath(context, directory, fileName);
                    string path = fileName;

                    string scriptDirectory = NameCheck.GetDirectoryName(fileName);
                    // The constructor path parses relative to the including element's directory
                    // instead of the target file's own directory.
                    if (useBaseDirectory)
                        scriptDirectory = directory;
                    IRequestHandler handler = null;
                    try
                    {
                        string baseName = NameCheck.GetBaseName(fileName);
                        if (NameCheck.IsEmpty(baseName))
                            baseName = fileName;
                        string className = CodeWriter.GetNamespaceName(baseName) + "." + CodeWriter.GetClassName(baseName);
                        // The compiled cache is consulted only when a context exists. A
                        // LogException during this lookup is swallowed, so the code falls back to
                        // parsing.
                        if (context != null && context.GetCompiledCache().Find(className, 5) != null)
                        {
                            handler = context.GetCompiledScript(className);
                            FileSourceOperation.Configure(context, handler, directory, resolvedName);
                        }
                    }
                    catch (LogException)
                    {
                    }
                    if (handler == null)
                    {
                        ScriptProcessor processor = null;
                        // Script text supplied by the context is preferred. Without it, the
                        // processor is built from the path and validated.
                        string scriptText = context != null ? context.GetScriptText(path) : null;
                        if (scriptText != null)
                        {
                            processor = new ScriptProcessor(null);
                            processor.Parse(scriptDirectory, path, scriptText, null, null);
                        }
                        else
                        {
                            processor = new ScriptProcessor(path, scriptDirectory);
                            processor.Validate();
                        }
                        handler = processor;
                        if (this.element != null)
                        {
                            // Only freshly parsed scripts are attached. Links are set in both
                            // directions so the parsed root sits under this include element.
                            this.element.AddChild(processor.rootNode);
                            processor.rootNode.SetParent(this.element);
                        }
                    }
                    if (handler != null)
                    {
                        cache.Set(cacheKey, handler);
                        return handler;
                    }
                }
            }
            catch (Exception ex)
            {
                // Every failure in loading, including a MappingException raised inside, is wrapped
                // again. The message shows fileName as it was when the failure occurred, which may
                // already be resolved.
                throw new MappingException(this.GetTagName(), "Could not include file " + fileName + ". " + ExceptionText.Describe(ex), this.element);
            }
            return null;
        }
        public string GetTagName()
        {
            return this.tagName;
        }
        public void GenerateCode(CodeWriter writer)
        {
            // Only CSharpWriter2 gets a full call; other writers receive just the tag name.
            if (writer is CSharpWriter2)
                this.WriteCSharp((CSharpWriter2)writer);
            else
                writer.WriteTag(this.GetTagName());
        }
        private void WriteCSharp(CSharpWriter2 writer)
        {
            if (this.element != null)
                writer.WriteLocation(this.element).NewLine();
            writer.Append("RSBIncludeKeyWord").Append(".Exec(");
            // The call receives the tag name, the file template, the language and the
            // working-directory expression, followed by the execution context added on the next
            // line.
            writer.AppendCall("RSBIncludeKeyWord", this.GetTagName(), this.fileTemplate, this.language, "getWorkingDirectory()").Append(", ");
            writer.AppendContext().Append(")").EndLine();
        }
    }
}
