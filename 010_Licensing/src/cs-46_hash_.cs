/*
 * Implements the map and match script keywords, two type-lookup resolvers, and a per-type cache of
 * method lookups. MapNode and MatchNode read their settings from element attributes in the
 * constructor and fail early on unknown or missing ones. At run time each calls mg, registers
 * itself with the context through o, does its work, reports a LogException through M and rethrows
 * it, and always calls J in a finally block. MapNode copies values from an input item to an output
 * item according to a parsed map string, while MatchNode runs its children or an else branch
 * depending on a comparison. ImportResolver and TypeAwareResolver produce TypeBinding objects, and
 * TypeBinding picks a method by name and argument count.
 */
using System;
using System.Threading;

namespace Licensing {
    /// <summary>
    /// Attribute names are matched loosely, so "from" or any name starting with "in" sets the
    /// source template, and "to" or any name starting with "out" sets the destination. Because the
    /// "from" test runs first, a name such as "into" becomes the source.
    /// </summary>
    internal sealed class MapNode: IReportSink {
        private FormatTemplate fromTemplate;
        private FormatTemplate toTemplate;
        private FormatTemplate mapTemplate;
        private ElementNode element;
        private string tagName = null;
        /// <summary>
        /// Parsed map string, with each key paired to its source name; it is rebuilt only when
        /// ApplyMap reparses.
        /// </summary>
        internal OrderedMap mappings = null;
        /// <summary>
        /// Last rendered map string; null means the map has not been parsed yet.
        /// </summary>
        internal string mapString = null;
        public MapNode(ElementNode element) {
            this.element = element;
            tagName = Keyword.GetQualifiedName(element);
            PIN attributes = this.element.l.Y();
            while (attributes.cm()) {
                AttributeNode attribute = (AttributeNode)(attributes.OZ());
                string name = attribute.q();
                string value = attribute.u();
                if (name.Equals("from") || name.StartsWith("in")) {
                    fromTemplate = new FormatTemplate(value, this.element);
                } else if (name.Equals("to") || name.StartsWith("out")) {
                    toTemplate = new FormatTemplate(value, this.element);
                } else if (name.Equals("map")) {
                    mapTemplate = new FormatTemplate(value, this.element);
                } else {
                    throw new MappingException(GetTagName(), "Unknown attribute \"" + name + "\".", this.element);
                }
            }
            // All three templates are required, since ApplyMap renders each of them without null
            // checks.
            if (fromTemplate == null || toTemplate == null || mapTemplate == null) {
                throw new MappingException(GetTagName(), "The \"from\", \"to\" and \"map\" attributes must be specified.", this.element);
            }
        }
        /// <summary>
        /// Fetches every value stored under sourceName in the input and writes each one to the
        /// output under a numbered name starting at 1. For example, two values under "a" copied to
        /// "b" become "b#1" and "b#2". A null list copies nothing.
        /// </summary>
        private static void CopyValues(string sourceName, string targetName, CallParams input, CallParams output) {
            NodeList values = input.yQ(sourceName, true);
            if (values != null) {
                for (int index = 0; index < values.g(); index++) {
                    output.yx(targetName + "#" + (index + 1), (string)(values.p(index)));
                }
            }
        }
        /// <summary>
        /// The finally block makes J run on success and on failure, while M sees only LogException
        /// before it is rethrown unchanged.
        /// </summary>
        public void Execute2(ExecutionContext context) {
            context.mg(element.bzw);
            context.o(this);
            try {
                try {
                    ApplyMap(this, context);
                } catch(LogException ex) {
                    context.M((IReportSink)this, ex);
                    throw;
                }
            } finally {
                context.J(this);
            }
        }
        /// <summary>
        /// Resolves the input and output items from the rendered from and to templates, parses the
        /// map string into key and source pairs when needed, then copies values for each pair.
        /// </summary>
        public static void ApplyMap(MapNode node, ExecutionContext context) {
            CallParams input = context.K(node.fromTemplate.Render(context));
            // The from template is rendered a second time to build the error message.
            if (input == null) {
                throw new MappingException(node.GetTagName(), "The input item " + node.fromTemplate.Render(context) + " could not be found.", node.element);
            }
            CallParams output = context.l(node.toTemplate.Render(context));
            // The parse is cached across runs unless the map template has formatters, because
            // their output can change from one run to the next.
            if (node.mapString == null || node.mapTemplate.HasFormatters()) {
                node.mapString = node.mapTemplate.Render(context);
                node.mappings = new OrderedMap();
                const int expectKey = 1;
                const int expectValue = 2;
                string pendingKey = null;
                string token = "";
                int state = expectKey;
                // Letters, digits and : @ # _ * build a token, and any other character ends it.
                // Finished tokens alternate between key and value. For example, "a -> b, c -> d"
                // gives the tokens a, b, c and d, which become the pairs a to b and c to d. Runs
                // of separators produce no empty tokens.
                for (int index = 0; index < node.mapString.Length; index++) {
                    char ch = node.mapString[index];
                    bool isNameChar = (ch >= 'A' && ch <= 'Z')
                        || (ch >= 'a' && ch <= 'z')
                        || (ch >= '0' && ch <= '9')
                        || ch == ':' || ch == '@' || ch == '#' || ch == '_' || ch == '*';
                    if (isNameChar) {
                        token = token + ch;
                    } else if (!token.Equals("")) {
                        if (state == expectKey) {
                            state = expectValue;
                            pendingKey = token.ToString();
                            token = "";
                        } else {
                            state = expectKey;
                            node.mappings.q(pendingKey, token);
                            token = "";
                        }
                    }
                }
                // A token left at the end of the string must be a value. A key left over, with or
                // without trailing separators, makes the string invalid. An empty string gives no
                // pairs and no error.
                if (!token.Equals("")) {
                    if (state != expectValue) {
                        throw new MappingException(node.GetTagName(), "Invalid map string.", node.element);
                    }
                    node.mappings.q(pendingKey, token);
                } else if (state == expectValue) {
                    throw new MappingException(node.GetTagName(), "Invalid map string.", node.element);
                }
            }
            // After a pair whose source has a wildcard has been handled, reaching any further key
            // throws.
            bool hasAggregate = false;
            PIN keys = node.mappings.o();
            while (keys.cm()) {
                if (hasAggregate) {
                    throw new MappingException(node.GetTagName(), "The map can have only one mapping if an aggregate map (foo:* -> bar:*) is used.", node.element);
                }
                // The key is the output name and its stored value is the input name, so "a -> b"
                // reads b from the input and writes it as a.
                string key = (string)(keys.OZ());
                string sourceName = (string)(node.mappings.q(key));
                int keyWildcard = key.IndexOf('*');
                int sourceWildcard = sourceName.IndexOf('*');
                if (sourceWildcard != -1) {
                    hasAggregate = true;
                    // A wildcard source can match many names, so the output side also needs a
                    // wildcard to give each copy its own name.
                    if (keyWildcard == -1) {
                        throw new MappingException(node.GetTagName(), "If the source maps to more than one attribute, the destination cannot be a single attribute.", node.element);
                    }
                    // Each name that n returns for the wildcard source gets its own output name.
                    // That name is built from a piece of the key, bounded by position 0 and the
                    // key's wildcard index, plus a piece of the matched name starting at the
                    // source wildcard index.
                    NodeList names = input.n(sourceName);
                    for (int index = 0; index < names.g(); index++) {
                        string targetName = "";
                        targetName += StringUtil2.i(key, 0, keyWildcard);
                        string name = (string)(names.p(index));
                        targetName += StringUtil2.b(name, sourceWildcard);
                        CopyValues(name, targetName, input, output);
                    }
                } else {
                    CopyValues(sourceName, key, input, output);
                }
            }
        }
        public string GetTagName() {
            return tagName;
        }
        /// <summary>
        /// A CSharpWriter2 receives a generated call. Any other writer gets only the tag name
        /// through o.
        /// </summary>
        public void GenerateCode(CodeWriter writer) {
            CSharpWriter2 csharpWriter = (object)writer as CSharpWriter2;
            if (csharpWriter != null) {
                WriteCSharp(csharpWriter);
            } else {
                writer.o(GetTagName());
            }
        }
        /// <summary>
        /// Emits a call to RSBMapKeyWord.Exec whose arguments are the tag name and the three
        /// templates, written through r.
        /// </summary>
        private void WriteCSharp(CSharpWriter2 writer) {
            if (element != null) {
                writer.K(element).a();
            }
            writer.n("RSBMapKeyWord.Exec(");
            string className = "RSBMapKeyWord";
            object[] arguments = new object[4] {
                GetTagName(),
                fromTemplate,
                toTemplate,
                mapTemplate
            };
            writer.r(className, arguments).n(", ");
            writer.b().n(")").l();
        }
        /// <summary>
        /// Lists the accepted spellings of the keyword, and the constructor uses it to resolve the
        /// tag name.
        /// </summary>
        internal static KeywordNamespace Keyword = new KeywordNamespace("map", "rsb:map", "api:map", new string[0]);
    }
    /// <summary>
    /// type defaults to "exact" when the attribute is absent, and value and pattern are required.
    /// </summary>
    internal sealed class MatchNode: IReportSink, IWriteDispatcher {
        private FormatTemplate patternTemplate;
        private FormatTemplate valueTemplate;
        private ElementNode element;
        private IReportSink elseNode;
        private System.Text.RegularExpressions.Regex regex;
        private string tagName = null;
        /// <summary>
        /// 0 means exact, 1 means glob and 2 means regex. The constructor only ever sets one of
        /// these three.
        /// </summary>
        private int matchType = 0;
        public MatchNode(ElementNode element) {
            this.element = element;
            tagName = Keyword.GetQualifiedName(element);
            elseNode = null;
            string matchTypeName = "exact";
            PIN attributes = this.element.l.Y();
            while (attributes.cm()) {
                AttributeNode attribute = (AttributeNode)(attributes.OZ());
                string name = attribute.q();
                string value = attribute.u();
                if (StringUtil2.e(name, "pattern")) {
                    patternTemplate = new FormatTemplate(value, this.element);
                } else if (StringUtil2.e(name, "type")) {
                    matchTypeName = value;
                } else if (StringUtil2.e(name, "value")) {
                    valueTemplate = new FormatTemplate(value, this.element);
                } else {
                    throw new MappingException(GetTagName(), "Unknown attribute " + name + ".", this.element);
                }
            }
            if (valueTemplate == null || patternTemplate == null) {
                throw new MappingException(GetTagName(), "The attribute 'value' & 'pattern' must be specified for a " + GetTagName() + ".", this.element);
            }
            // The type names are compared case-sensitively, so "Regex" is rejected with the error
            // below.
            if (matchTypeName.Equals("exact")) {
                matchType = 0;
            } else if (matchTypeName.Equals("glob")) {
                matchType = 1;
            } else if (matchTypeName.Equals("regex")) {
                matchType = 2;
            } else {
                throw new MappingException(GetTagName(), "The attribute 'type' can only be 'exact', 'glob' or 'regex'.", this.element);
            }
        }
        /// <summary>
        /// When the match succeeds, each child element's statement runs in document order, and
        /// children with no statement are skipped. When it fails, only the else node runs, if one
        /// exists.
        /// </summary>
        public void Execute2(ExecutionContext context) {
            context.mg(element.bzw);
            context.o(this);
            try {
                try {
                    if (IsMatch(this, context)) {
                        NodeList children = element.n();
                        PIN enumerator = children.Y();
                        while (enumerator.cm()) {
                            ElementNode child = (ElementNode)(enumerator.OZ());
                            // A child whose u is not an IReportSink makes this cast throw.
                            IReportSink statement = (IReportSink)(child.u);
                            if (statement != null) {
                                statement.Execute2(context);
                            }
                        }
                    } else if (elseNode != null) {
                        elseNode.Execute2(context);
                    }
                } catch(LogException ex) {
                    context.M((IReportSink)this, ex);
                    throw;
                }
            } finally {
                context.J(this);
            }
        }
        /// <summary>
        /// Renders both templates on every call. Exact mode uses ordinal, case-sensitive equality,
        /// and glob mode passes the value first and the pattern second.
        /// </summary>
        public static bool IsMatch(MatchNode node, ExecutionContext context) {
            bool matched = false;
            string value = node.valueTemplate.Render(context);
            string pattern = node.patternTemplate.Render(context);
            switch (node.matchType) {
            case 0:
                if (pattern.Equals(value)) {
                    matched = true;
                }
                break;
            case 1:
                if (GlobMatcher.F(value, pattern)) {
                    matched = true;
                }
                break;
            case 2:
                // The compiled Regex is reused unless the pattern template has formatters. The
                // match is unanchored, so the pattern "ab" matches "xaby".
                if (node.regex == null || node.patternTemplate.HasFormatters()) {
                    node.regex = new System.Text.RegularExpressions.Regex(pattern);
                }
                System.Text.RegularExpressions.Match match = node.regex.Match(value);
                if (match.Success) {
                    matched = true;
                }
                break;
            }
            return matched;
        }
        /// <summary>
        /// Only a child whose u is a SchemaElement is taken as the else branch, and a later one
        /// replaces an earlier one. Other children are ignored here.
        /// </summary>
        public void AddChild(ElementNode child) {
            if (child.u is SchemaElement) {
                element.TB(child);
                elseNode = (SchemaElement)(child.u);
            }
        }
        public string GetTagName() {
            return tagName;
        }
        public void GenerateCode(CodeWriter writer) {
            CSharpWriter2 csharpWriter = (object)writer as CSharpWriter2;
            if (csharpWriter != null) {
                WriteCSharp(csharpWriter);
            } else {
                writer.o(GetTagName());
            }
        }
        /// <summary>
        /// Emits an if statement around RSBMatchKeyWord.Exec, then the children's code, then an
        /// optional else block holding the else node's code.
        /// </summary>
        private void WriteCSharp(CSharpWriter2 writer) {
            if (element != null) {
                writer.K(element).a();
            }
            writer.n("if (RSBMatchKeyWord.Exec(");
            string className = "RSBMatchKeyWord";
            object[] arguments = new object[4] {
                GetTagName(),
                patternTemplate,
                matchType,
                valueTemplate
            };
            writer.r(className, arguments).n(", ");
            writer.b().n(")) {").a().X();
            NodeList children = element.n();
            PIN enumerator = children.Y();
            while (enumerator.cm()) {
                ElementNode child = (ElementNode)(enumerator.OZ());
                IReportSink statement = (IReportSink)(child.u);
                if (statement != null) {
                    statement.GenerateCode(writer);
                }
            }
            if (elseNode != null) {
                writer.s().n("} else {").a().X();
                elseNode.GenerateCode(writer);
            }
            writer.s().n("}").a();
        }
        internal static KeywordNamespace Keyword = new KeywordNamespace("match", "rsb:match", "api:match", new string[0]);
    }
    /// <summary>
    /// Asks the type loader first, using the name as converted by ExpressionUtil.qr. A found type
    /// becomes a binding with only TargetType set, and otherwise the lookup goes to the fallback.
    /// </summary>
    internal sealed class TypeAwareResolver: IRecordFactory {
        private IChainable fallback;
        private TypeLoader typeLoader;
        public TypeAwareResolver(IChainable fallback, TypeLoader typeLoader) {
            this.fallback = fallback;
            this.typeLoader = typeLoader;
        }
        /// <summary>
        /// Imports are not recorded by this resolver.
        /// </summary>
        public void RegisterImport(string library, string namespaceName, string prefix) {
        }
        public TypeBinding Lookup(string name, int arity) {
            if (typeLoader != null) {
                System.Type type = typeLoader.tZ(ExpressionUtil.qr(name));
                if (type != null) {
                    TypeBinding binding = new TypeBinding();
                    binding.TargetType = type;
                    return binding;
                }
            }
            return fallback.Lt(name, arity);
        }
    }
    /// <summary>
    /// Resolves names in three stages: prefixed imports, then every imported library by full name,
    /// then the parent resolver.
    /// </summary>
    internal sealed class ImportResolver: IRecordFactory {
        private NodeList libraries;
        private IChainable chain;
        private IRecordFactory parent;
        private NodeList entries;
        public ImportResolver(IRecordFactory parent, IChainable chain) {
            entries = new NodeList();
            libraries = new NodeList();
            this.parent = parent;
            this.chain = chain;
        }
        /// <summary>
        /// A library that cannot be found stops the import with a LogException. A null prefix is
        /// stored as an empty one, and a prefix entry is added only when NameCheck.M rejects the
        /// namespace name.
        /// </summary>
        public void RegisterImport(string library, string namespaceName, string prefix) {
            IChainable found = chain.cO(library);
            if (found == null) {
                throw new LogException("rsb:import", "Could not find the library '" + library + "'.");
            }
            libraries.Add(found);
            if (prefix == null) {
                prefix = "";
            }
            if (!NameCheck.M(namespaceName)) {
                entries.Add(new ImportResolver.ImportEntry(prefix, namespaceName, found));
            }
        }
        private TypeBinding LookupInLibraries(string name, int arity) {
            for (int index = 0; index < libraries.g(); index++) {
                IChainable library = (IChainable)(libraries.g(index));
                TypeBinding binding = library.Lt(name, arity);
                if (binding != null) {
                    return binding;
                }
            }
            return null;
        }
        /// <summary>
        /// The name is split at its first dot only when that dot is not the first character. For
        /// example, "x.Foo" gives the prefix "x" and the local name "Foo", while "Foo" or ".Foo"
        /// keep the prefix "" and the whole name.
        /// </summary>
        public TypeBinding Lookup(string name, int arity) {
            TypeBinding binding = null;
            string prefix = "";
            string localName = name;
            int dot = name.IndexOf('.');
            if (dot > 0) {
                prefix = StringUtil2.i(name, 0, dot);
                localName = StringUtil2.b(name, dot + 1);
            }
            if (prefix != null) {
                binding = LookupByPrefix(prefix, localName, arity);
            }
            if (binding == null) {
                binding = LookupInLibraries(name, arity);
            }
            if (binding == null) {
                binding = parent.Lookup(name, arity);
            }
            return binding;
        }
        private TypeBinding LookupByPrefix(string prefix, string localName, int arity) {
            // Entries are searched from newest to oldest, so the latest import with a matching
            // prefix wins. For example, prefix "x" with namespace "A.B" turns "x.Foo" into
            // "A.B.Foo".
            for (int index = entries.g() - 1; index >= 0; index--) {
                ImportResolver.ImportEntry entry = (ImportResolver.ImportEntry)(entries.g(index));
                if (entry.prefix.Equals(prefix)) {
                    string qualifiedName = entry.namespaceName + "." + localName;
                    TypeBinding binding = entry.library.Lt(qualifiedName, arity);
                    if (binding != null) {
                        return binding;
                    }
                }
            }
            return null;
        }
        internal sealed class ImportEntry {
            public IChainable library;
            public string namespaceName;
            public string prefix;
            public ImportEntry(string prefix, string namespaceName, IChainable library) {
                this.prefix = prefix;
                this.namespaceName = namespaceName;
                this.library = library;
            }
        }
    }
    internal sealed class TypeBinding {
        public System.Type TargetType;
        public string ElementName;
        public string ElementPrefix;
        /// <summary>
        /// Returns the first public method of TargetType that has the given name and the same
        /// number of parameters as arguments. A leading IVariableScope parameter is not counted, so
        /// Run(IVariableScope, string) matches two arguments... one argument.
        /// </summary>
        public System.Reflection.MethodInfo FindMethod(string name, string[] arguments) {
            if (methodCache == null) {
                methodCache = new OrderedMap();
            }
            if (TargetType == null) {
                return null;
            }
            // The cache key joins the name and the argument count, for example "Run:2". Only
            // successful lookups are cached, so a miss scans the methods again on the next call.
            string cacheKey = name + ":" + arguments.Length;
            if (methodCache.ContainsKey(cacheKey)) {
                return (System.Reflection.MethodInfo)(methodCache.q(cacheKey));
            }
            System.Reflection.MethodInfo[] methods = TargetType.GetMethods();
            for (int index = 0; index < methods.Length; index++) {
                System.Reflection.MethodInfo method = methods[index];
                if (method.Name.Equals(name)) {
                    System.Reflection.ParameterInfo[] parameters = method.GetParameters();
                    int parameterCount = parameters.Length;
                    if (parameters.Length >= 1 && parameters[0].ParameterType == typeof(IVariableScope)) {
                        parameterCount--;
                    }
                    if (parameterCount == arguments.Length) {
                        methodCache.q(cacheKey, method);
                        return method;
                    }
                }
            }
            return null;
        }
        /// <summary>
        /// Created lazily on the first FindMethod call, even when TargetType is null.
        /// </summary>
        private OrderedMap methodCache = null;
    }
}
