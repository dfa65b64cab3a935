using System;
using System.Text;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Licensing {
	/// <summary>
	/// Derives from Constants and overrides its Reset, ReadOptionValue and RaiseError. One instance
	/// holds the parsing state of one document at a time; FinishReading or ResetForNextDocument
	/// clears that state for the next document.
	/// </summary>
	internal sealed class XmlParser : Constants
    {
        /// <summary>
        /// Used by EndProcessingInstruction to pull name=value pairs out of an instruction body.
        /// Group 1 captures the name before '=', group 2 the opening quote if there is one, and
        /// group 3 the value; the lookbehinds stop a quoted value at its matching quote, and an
        /// unquoted value runs over word characters only.
        /// </summary>
        private static RegexPattern AttributePattern;

        /// <summary>
        /// Bit flags for every UTF-16 code unit: 1 marks whitespace, 2 marks characters that may
        /// start a name, and 4 marks characters that may continue one. Name-start characters get 6
        /// so they pass both tests. The table is public and static, and parsers read it directly
        /// until they copy it.
        /// </summary>
        public static byte[] CharFlags;

        /// <summary>
        /// Namespace bindings in scope, fed by xmlns attributes and DeclareNamespace and consulted
        /// when prefixes are resolved to URIs.
        /// </summary>
        private NamespaceStack namespaceScopes;

        /// <summary>
        /// The last string given to SetNameStartChars, kept only so GetNameStartChars can report
        /// it; the flags themselves live in charTable.
        /// </summary>
        private string nameStartChars;

        private string nameChars;

        /// <summary>
        /// Node found by the last ResolvePath call. It is reused only when the same absolute path
        /// is asked for again.
        /// </summary>
        private DomNode cachedPathNode;

        /// <summary>
        /// Path of the last ResolvePath call. It is cleared whenever input is appended or ExitNode
        /// moves the current node, because either can change what a path resolves to.
        /// </summary>
        private string cachedPath;

        /// <summary>
        /// Start of the raw input span not yet consumed. Handlers set it to pendingEnd once they
        /// report a piece, and CompactBuffer discards the characters before it.
        /// </summary>
        private int pendingStart;

        /// <summary>
        /// End of the raw span. GetPendingText, which backs the RawText option, returns
        /// pendingStart..pendingEnd.
        /// </summary>
        private int pendingEnd;

        /// <summary>
        /// Running total of characters that CompactBuffer has cut from the front of CharBuffer. The
        /// CurrentElementOffset option adds it so the offset counts from the start of the whole
        /// input.
        /// </summary>
        private int discardedCount;

        /// <summary>
        /// Start of the character-data range waiting for FlushText. States 24 and 25 also use it
        /// for the body of a bracketed section.
        /// </summary>
        private int textStart;

        private int textEnd;

        /// <summary>
        /// Start of the current name, attribute value, comment, declaration or instruction body. An
        /// itemEnd below itemStart means the item is empty.
        /// </summary>
        private int itemStart;

        private int itemEnd;

        /// <summary>
        /// The entity name begins just after '&amp;'. entityEnd is the index of the character that
        /// ended the name, so a ';' terminator is not part of the range.
        /// </summary>
        private int entityStart;

        private int entityEnd;

        /// <summary>
        /// Index of the '&lt;' that opened the current tag. State 2 sets it to position - 2,
        /// because both '&lt;' and the character after it have already been read.
        /// </summary>
        private int elementStart;

        /// <summary>
        /// Fills CharFlags once per process. The letter ranges follow the XML rules for name
        /// characters, limited to the 16-bit range a char can hold; 65..90 and 97..122 are the
        /// ASCII letters.
        /// </summary>
        static XmlParser()
        {
            AttributePattern = new RegexPattern("(\\w*)=(\"|')?((?:(?<=')[^']*)|(?:(?<=\")[^\"]*)|[\\w]*)\\2?");
            CharFlags = new byte[65536];
            // Space, tab, line feed, carriage return and form feed get the whitespace bit. No
            // other code sets bit 1, so FlushText, state 8 and the attribute states treat only
            // these five characters as blank.
            CharFlags[32] |= 1;
            CharFlags[9] |= 1;
            CharFlags[10] |= 1;
            CharFlags[13] |= 1;
            CharFlags[12] |= 1;
            // ':' and '_' may both start and continue a name. Because ':' counts as a name
            // character, a prefixed name such as x:a is read as one name, which CreateElementTag
            // and StripPrefix split later.
            CharFlags[58] |= 6;
            CharFlags[95] |= 6;
            for (int i = 65; i <= 90; i++)
            {
                CharFlags[i] |= 6;
            }
            for (int i = 97; i <= 122; i++)
            {
                CharFlags[i] |= 6;
            }
            for (int i = 192; i <= 214; i++)
            {
                CharFlags[i] |= 6;
            }
            for (int i = 216; i <= 246; i++)
            {
                CharFlags[i] |= 6;
            }
            for (int i = 248; i <= 767; i++)
            {
                CharFlags[i] |= 6;
            }
            for (int i = 880; i <= 893; i++)
            {
                CharFlags[i] |= 6;
            }
            for (int i = 895; i <= 8191; i++)
            {
                CharFlags[i] |= 6;
            }
            for (int i = 8204; i <= 8205; i++)
            {
                CharFlags[i] |= 6;
            }
            for (int i = 8304; i <= 8591; i++)
            {
                CharFlags[i] |= 6;
            }
            for (int i = 11264; i <= 12271; i++)
            {
                CharFlags[i] |= 6;
            }
            for (int i = 12289; i <= 55295; i++)
            {
                CharFlags[i] |= 6;
            }
            for (int i = 63744; i <= 64975; i++)
            {
                CharFlags[i] |= 6;
            }
            for (int i = 65008; i <= 65533; i++)
            {
                CharFlags[i] |= 6;
            }
            // These characters may continue a name but not start one: '-', '.', the middle dot,
            // the digits 0-9 and the combining-mark ranges. SetAllowLeadingDigit can add the start
            // bit to the digits later.
            CharFlags[45] |= 4;
            CharFlags[46] |= 4;
            CharFlags[183] |= 4;
            for (int i = 48; i <= 57; i++)
            {
                CharFlags[i] |= 4;
            }
            for (int i = 768; i <= 879; i++)
            {
                CharFlags[i] |= 4;
            }
            for (int i = 8255; i <= 8256; i++)
            {
                CharFlags[i] |= 4;
            }
        }

        /// <summary>
        /// Starts as a reference to the shared CharFlags. EnsureOwnCharTable swaps in a private
        /// copy before any setter writes to it, so customising one parser leaves every other
        /// parser's table unchanged.
        /// </summary>
        private byte[] charTable = CharFlags;

        /// <summary>
        /// State of ParseTo. 0 is text, 2 is just after '&lt;', and 1 is the name after '&lt;'. 3-7
        /// are start-tag attributes: 3 between attributes, 4 the name, 5 after the name, 6 after
        /// '=', 7 an unquoted value. 11 and 12 are quoted values, 13, 29 and 18 are closing tags,
        /// and 14-17 are entities. 8 follows markup. 19, 20, 30 and 31 are comments, 21 is an
        /// instruction, 22 is just after "&lt;!", 23 and 26-28 are declarations, and 24-25 are
        /// bracketed sections.
        /// </summary>
        private int state = 0;

        /// <summary>
        /// Recreated by ResetState. EndElementName, EndAttributeName and EndElement read names out
        /// of CharBuffer ranges through its r method.
        /// </summary>
        private TextExtractor nameExtractor = null;

        private string elementName = null;

        private string attributeName = null;

        /// <summary>
        /// Holds all input when cacheContent is on. Otherwise it holds only the unconsumed tail,
        /// and CompactBuffer shifts the offsets to match. Every offset field and every range passed
        /// to GetBufferRange indexes into it.
        /// </summary>
        protected internal StringBuilder CharBuffer = null;

        /// <summary>
        /// Turns on namespace resolution, the element-name and tag stacks, and the checks that
        /// throw on unbalanced or malformed tags. SetBuildDom also sets it.
        /// </summary>
        private bool trackElements = false;

        /// <summary>
        /// When on, StartElement builds a DomNode for each element and text is added to the current
        /// node's ekd.
        /// </summary>
        private bool buildDom = false;

        /// <summary>
        /// When off, AppendText and AppendChars call CompactBuffer before appending. Node text and
        /// content are then not available, and GetCurrentNodeText and GetCurrentContent return "".
        /// </summary>
        private bool cacheContent = true;

        /// <summary>
        /// Lets state 31 accept whitespace and another dash pair between a comment's closing "--"
        /// and the '&gt;'.
        /// </summary>
        private bool htmlComments = false;

        /// <summary>
        /// Names of the open elements, appended by EndElementName. EndElement compares the closing
        /// name with the last entry and then removes it.
        /// </summary>
        protected internal AttributeList OpenElements = null;

        /// <summary>
        /// Namespace bindings declared on the tag being parsed. They are passed to each new
        /// DomNode, and SelectPath replaces the list with the selected node's own list.
        /// </summary>
        protected internal AttributeList PendingNamespaces = null;

        private bool recordNamespaces = true;

        /// <summary>
        /// Path stored by the last successful SelectPath. GetSelectedValue returns it, and
        /// ResetForNextDocument clears it.
        /// </summary>
        private string selectedPath = "";

        /// <summary>
        /// When on, SelectPath stores the node's own s() path instead of the text it was given.
        /// </summary>
        private bool resolveXPathOnSet = true;

        /// <summary>
        /// Attributes of the current tag. SelectPath replaces the list with the selected node's
        /// list, and FindAttribute searches it.
        /// </summary>
        protected internal AttributeList Attributes = null;

        /// <summary>
        /// First node created in a DOM parse; absolute paths start here.
        /// </summary>
        protected internal DomNode RootNode = null;

        /// <summary>
        /// Node that new elements attach to while parsing, and after SelectPath the node that
        /// relative paths and the node getters use.
        /// </summary>
        protected internal DomNode CurrentNode = null;

        /// <summary>
        /// Bit 1 ignores unknown attribute prefixes and bit 2 ignores unknown element prefixes. The
        /// default 3 ignores both, so such prefixes are reported through RaiseError and get an
        /// empty URI instead of throwing.
        /// </summary>
        private int prefixFlags = 3;

        /// <summary>
        /// When on, each line feed in text flushes the line so far with FlushText mode 3. Emitted
        /// lines are marked as consumed, so compaction can drop them.
        /// </summary>
        private bool trackNewlines = true;

        /// <summary>
        /// Set on a start tag named SCRIPT. While it is set, state 1 turns any tag other than a
        /// closing tag back into text, until the matching end tag clears it.
        /// </summary>
        private bool inScript = false;

        /// <summary>
        /// Keeps whitespace as part of the text and not as separate whitespace events, and stores
        /// whitespace-only element content on the node through K.
        /// </summary>
        private bool preserveWhitespace = false;

        /// <summary>
        /// Makes FindAttribute throw Http2Exception 107 for a missing name instead of returning "".
        /// </summary>
        private bool errorOnEmptyAttr = false;

        /// <summary>
        /// Index in CharBuffer of the next character to read. After a completed append it equals
        /// CharBuffer.Length, which is what the end argument of Parse relies on.
        /// </summary>
        private int position = 0;

        /// <summary>
        /// Builds an attribute value that contains entities. States 15-17 append the literal pieces
        /// and the expansions, and GetAttributeValue appends the final literal piece.
        /// </summary>
        private TextBuffer attributeValueBuffer = new TextBuffer();

        /// <summary>
        /// Set by the first '&amp;' in a value. It tells GetAttributeValue to use
        /// attributeValueBuffer instead of the plain item range.
        /// </summary>
        private bool attributeHasEntities = false;

        /// <summary>
        /// Receives every Emit call. It is null when the constructor's listener was not an
        /// ITextSink, and then every event is dropped.
        /// </summary>
        private ITextSink sink = null;

        /// <summary>
        /// When on, Parse calls o() after each chunk has been scanned.
        /// </summary>
        private bool checkPendingException = true;

        private bool allowLeadingDigit = false;

        /// <summary>
        /// Makes states 0, 11 and 12 treat '&amp;' as an ordinary character instead of starting an
        /// entity.
        /// </summary>
        private bool skipEntities = false;

        /// <summary>
        /// When off, names that are not resolved through element tracking are reported without
        /// their prefix, using StripPrefix.
        /// </summary>
        private bool keepQualifiedNames = true;

        /// <summary>
        /// Stops ExpandEntity from calling EmitEntity, and with it the sink's chance to replace an
        /// expansion.
        /// </summary>
        private bool entityEventDisabled = false;

        /// <summary>
        /// When set, attributes and instruction pairs go to ReportAttribute instead of being
        /// collected. State 0 then keeps the same Attributes list across tags instead of allocating
        /// a new one.
        /// </summary>
        private bool retainAttributes = false;

        /// <summary>
        /// Backs the StringProcessingOptions option. The value 1 makes ExpandEntity decode entities
        /// even when no DOM is built.
        /// </summary>
        private int valueMode = 0;

        /// <summary>
        /// Value of the encoding pair found in the last processing instruction.
        /// </summary>
        private string declaredEncoding = "";

        /// <summary>
        /// One ElementTag per open element while trackElements is on, so an end tag can reuse the
        /// namespace that was resolved at its start tag.
        /// </summary>
        private Stack<ElementTag> elementTagStack = new Stack<ElementTag>();

        /// <summary>
        /// A listener that is not an ITextSink is accepted but ignored, leaving sink null.
        /// Initialize must run here because ResetState clears lists that Initialize creates.
        /// </summary>
        public XmlParser(object listener, object owner) : base(owner)
        {
            if (listener is ITextSink)
            {
                this.sink = (ITextSink)listener;
            }
            this.Initialize();
        }

        /// <summary>
        /// Releases the lists, the DOM, the extractor and the buffer, then lets the base class
        /// finish its own reset.
        /// </summary>
        public override void Reset(bool disposing)
        {
            this.OpenElements = null;
            this.namespaceScopes = null;
            this.Attributes = null;
            this.PendingNamespaces = null;
            this.nameExtractor = null;
            this.RootNode = null;
            this.CurrentNode = null;
            this.CharBuffer = null;
            base.Reset(disposing);
        }

        /// <summary>
        /// Reads or writes one named option. In each branch the argument-less q() call chooses
        /// between returning the current value as a string and storing a value taken from Y(), l()
        /// or g(). A store returns "", and names not handled here go to the base class.
        /// </summary>
        protected internal override string ReadOptionValue(ConfigLine option)
        {
            if (option.q("IgnoreBadAttributePrefixes"))
            {
                if (option.q())
                {
                    // string.Concat turns a bool into "True" or "False" and an int into its
                    // decimal text.
                    return string.Concat(this.GetIgnoreBadAttributePrefixes());
                }
                this.SetIgnoreBadAttributePrefixes(option.Y());
            }
            else if (option.q("IgnoreBadElementPrefixes"))
            {
                if (option.q())
                {
                    return string.Concat(this.GetIgnoreBadElementPrefixes());
                }
                this.SetIgnoreBadElementPrefixes(option.Y());
            }
            else if (option.q("CacheContent"))
            {
                if (option.q())
                {
                    return string.Concat(this.GetCacheContent());
                }
                this.SetCacheContent(option.Y());
            }
            else if (option.q("DisableEvalEntityEvent"))
            {
                if (option.q())
                {
                    return string.Concat(this.GetEntityEventDisabled());
                }
                this.SetEntityEventDisabled(option.Y());
            }
            else if (option.q("HTMLComments"))
            {
                if (option.q())
                {
                    return string.Concat(this.htmlComments);
                }
                this.htmlComments = option.Y();
            }
            else if (option.q("ResolveXPathOnSet"))
            {
                if (option.q())
                {
                    return string.Concat(this.resolveXPathOnSet);
                }
                this.resolveXPathOnSet = option.Y();
            }
            else if (option.q("CustomNamespace"))
            {
                if (option.q())
                {
                    return "";
                }
                // CustomNamespace has no readable value. A written value goes to DeclareNamespace
                // and must be in prefix:uri form.
                this.DeclareNamespace(option.l());
            }
            else if (option.q("PreserveWhitespace"))
            {
                if (option.q())
                {
                    return string.Concat(this.preserveWhitespace);
                }
                this.preserveWhitespace = option.Y();
            }
            else if (option.q("ErrorOnEmptyAttr"))
            {
                if (option.q())
                {
                    return string.Concat(this.errorOnEmptyAttr);
                }
                this.errorOnEmptyAttr = option.Y();
            }
            else if (option.q("HasXPath") && !option.q())
            {
                // HasXPath is answered only when the q() check is false, using the path from l().
                // Otherwise control falls through to the later branches and finally to the base
                // class.
                return string.Concat(this.HasPath(option.l()));
            }
            else if (option.q("CheckPendingException"))
            {
                if (option.q())
                {
                    return string.Concat(this.checkPendingException);
                }
                this.checkPendingException = option.Y();
            }
            else if (option.q("AllowLeadingDigit"))
            {
                if (option.q())
                {
                    return string.Concat(this.GetAllowLeadingDigit());
                }
                this.SetAllowLeadingDigit(option.Y());
            }
            else
            {
                // XContents and RawText can only be read. A request that fails the q() condition
                // falls through to the StringProcessingOptions test and then to the base class.
                if (option.q("XContents") && option.q())
                {
                    return this.GetCurrentContent();
                }
                if (option.q("RawText") && option.q())
                {
                    return this.GetPendingText();
                }
                if (option.q("StringProcessingOptions"))
                {
                    if (option.q())
                    {
                        return string.Concat(this.GetValueMode());
                    }
                    this.SetValueMode(option.g());
                }
                else
                {
                    if (option.q("CurrentElementOffset"))
                    {
                        if (option.q())
                        {
                            // Only when cacheContent is off does the buffer get trimmed, so only
                            // then is discardedCount added. For example, 4000 discarded characters
                            // and an elementStart of 12 give 4012.
                            return (!cacheContent) ? string.Concat(this.discardedCount + elementStart) : string.Concat(elementStart);
                        }
                    }
                    // A written CurrentElementOffset ends up here, as does any option name not
                    // matched above.
                    return base.ReadOptionValue(option);
                }
            }
            return "";
        }

        protected internal bool GetPreserveWhitespace()
        {
            bool result = this.preserveWhitespace;
            return result;
        }

        protected internal void SetPreserveWhitespace(bool value)
        {
            this.preserveWhitespace = value;
        }

        protected internal bool GetKeepQualifiedNames()
        {
            bool result = this.keepQualifiedNames;
            return result;
        }

        protected internal void SetKeepQualifiedNames(bool value)
        {
            this.keepQualifiedNames = value;
        }

        protected internal bool GetEntityEventDisabled()
        {
            bool result = this.entityEventDisabled;
            return result;
        }

        protected internal void SetEntityEventDisabled(bool value)
        {
            this.entityEventDisabled = value;
        }

        protected internal bool GetRetainAttributes()
        {
            bool result = this.retainAttributes;
            return result;
        }

        protected internal void SetRetainAttributes(bool value)
        {
            this.retainAttributes = value;
        }

        protected internal int GetValueMode()
        {
            int result = this.valueMode;
            return result;
        }

        protected internal void SetValueMode(int value)
        {
            this.valueMode = value;
        }

        /// <summary>
        /// Expects "prefix:uri" and splits it at the first ':' found by IndexOf, which is the index
        /// handed to StringUtil.X and StringUtil.qq. A declaration with no ':' does nothing.
        /// </summary>
        public void DeclareNamespace(string declaration)
        {
            int num = declaration.IndexOf(":");
            if (num > -1)
            {
                string prefix = StringUtil.X(declaration, 0, num);
                string str = StringUtil.qq(declaration, num + 1);
                NamespaceBinding binding = new NamespaceBinding(str, prefix);
                if (this.recordNamespaces)
                {
                    this.PendingNamespaces.Add(binding);
                }
                // With tags open, the binding does not go into namespaceScopes. Instead, every tag
                // on elementTagStack whose t equals the prefix and whose q is still empty gets the
                // URI in q. With no tags open, the binding is added through namespaceScopes.V.
                int count = this.elementTagStack.Count;
                if (count > 0)
                {
                    foreach (ElementTag tag in this.elementTagStack)
                    {
                        if (tag.t.Equals(prefix) && tag.q.Equals(""))
                        {
                            tag.q = str;
                        }
                    }
                }
                else
                {
                    this.namespaceScopes.V(binding);
                }
            }
        }

        public bool GetResolveXPathOnSet()
        {
            bool result = this.resolveXPathOnSet;
            return result;
        }

        public void SetResolveXPathOnSet(bool value)
        {
            this.resolveXPathOnSet = value;
        }

        public void SetIgnoreBadAttributePrefixes(bool value)
        {
            // -2 is ~1 in two's complement, so the false branch clears only bit 1. For example, 3
            // & -2 gives 2, which leaves element prefixes ignored.
            this.prefixFlags = ((!value) ? (this.prefixFlags & -2) : (this.prefixFlags | 1));
        }

        public bool GetIgnoreBadAttributePrefixes()
        {
            bool flag = (this.prefixFlags & 1) != 0;
            return flag;
        }

        public void SetIgnoreBadElementPrefixes(bool value)
        {
            // -3 is ~2, so the false branch clears only bit 2. For example, 3 & -3 gives 1.
            this.prefixFlags = ((!value) ? (this.prefixFlags & -3) : (this.prefixFlags | 2));
        }

        public bool GetIgnoreBadElementPrefixes()
        {
            bool flag = (this.prefixFlags & 2) != 0;
            return flag;
        }

        public string GetPendingText()
        {
            // Raw characters from pendingStart to pendingEnd, as exposed by the RawText option.
            string result = this.CharBuffer.ToString(this.pendingStart, this.pendingEnd - this.pendingStart);
            return result;
        }

        public string GetMarkedText()
        {
            string result = this.CharBuffer.ToString(this.textStart, this.textEnd - this.textStart);
            return result;
        }

        public string GetItemText()
        {
            string result = this.CharBuffer.ToString(this.itemStart, this.itemEnd - this.itemStart);
            return result;
        }

        /// <summary>
        /// Without entities the value is the item range. A valueless attribute such as b in &lt;a
        /// b&gt; leaves itemEnd one below itemStart and gives "". With entities, the literal tail
        /// after the last entity is appended to attributeValueBuffer, whose earlier pieces came
        /// from states 15-17, and the assembled text is returned.
        /// </summary>
        public string GetAttributeValue()
        {
            string result;
            if (!this.attributeHasEntities)
            {
                if (this.itemEnd <= this.itemStart)
                {
                    result = "";
                }
                else
                {
                    result = this.CharBuffer.ToString(this.itemStart, this.itemEnd - this.itemStart);
                }
            }
            else
            {
                if (this.itemStart < this.itemEnd)
                {
                    this.attributeValueBuffer.jO(this.CharBuffer.ToString(this.itemStart, this.itemEnd - this.itemStart));
                }
                result = this.attributeValueBuffer.M();
            }
            return result;
        }

        public string GetBufferSlice(int start, int end)
        {
            string result = this.CharBuffer.ToString(start, end - start);
            return result;
        }

        /// <summary>
        /// Creates the four lists before ResetState, which calls Clear on them.
        /// </summary>
        private void Initialize()
        {
            this.OpenElements = new AttributeList();
            this.namespaceScopes = new NamespaceStack();
            this.Attributes = new AttributeList();
            this.PendingNamespaces = new AttributeList();
            this.ResetState();
        }

        /// <summary>
        /// Returns the machine to state 0, with every offset at 0 and a new, empty CharBuffer. The
        /// DOM root and current node are dropped, but options such as buildDom, cacheContent, the
        /// flags and the character table are kept.
        /// </summary>
        private void ResetState()
        {
            this.state = 0;
            this.inScript = false;
            this.elementName = "";
            this.attributeName = "";
            this.position = 0;
            this.elementStart = 0;
            this.pendingStart = 0;
            this.pendingEnd = 0;
            this.discardedCount = 0;
            this.textStart = 0;
            this.textEnd = 0;
            this.itemStart = 0;
            this.itemEnd = 0;
            this.entityStart = 0;
            this.entityEnd = 0;
            this.OpenElements.Clear();
            this.namespaceScopes.d();
            this.RootNode = null;
            this.CurrentNode = null;
            this.Attributes.Clear();
            this.PendingNamespaces.Clear();
            this.nameExtractor = new TextExtractor();
            this.CharBuffer = new StringBuilder();
            this.X("utf-8");
        }

        internal string FindAttribute(string name)
        {
            // Searches the parser's Attributes list; after SelectPath that list is the selected
            // node's. The first entry whose i() equals name supplies the result through b(), so
            // with duplicate names the earlier one wins.
            for (int i = 0; i < this.Attributes.CountItems(); i++)
            {
                AttributeEntry entry = (AttributeEntry)this.Attributes.ItemAt(i);
                if (entry.i().Equals(name))
                {
                    return entry.b();
                }
            }
            if (this.errorOnEmptyAttr)
            {
                throw new Http2Exception(107, "Attribute does not exist.");
            }
            return "";
        }

        /// <summary>
        /// Needs a DOM and a current node, otherwise it throws Http2Exception 210. With detach, the
        /// node is passed to its parent's C method and the parent becomes current; at the root
        /// CurrentNode becomes null. Without detach, the node's i method is called and it stays
        /// current.
        /// </summary>
        public void ExitNode(bool detach)
        {
            if (!this.buildDom || this.CurrentNode == null)
            {
                throw new Http2Exception(210, "BuildDOM must have been enabled when parsing the file");
            }
            if (detach)
            {
                if (this.CurrentNode.X() == null)
                {
                    this.CurrentNode = null;
                }
                else
                {
                    DomNode parent = this.CurrentNode.X();
                    parent.C(this.CurrentNode);
                    this.CurrentNode = parent;
                }
            }
            else
            {
                this.CurrentNode.i();
            }
            // The path cache is cleared because relative paths resolve from CurrentNode, which may
            // have just changed.
            this.cachedPathNode = null;
            this.cachedPath = "";
        }

        public string GetAttribute(string name)
        {
            return this.FindAttribute(name);
        }

        public void AppendRaw(string text)
        {
            this.AppendText(text);
        }

        public void FinishReading()
        {
            this.ResetForNextDocument();
        }

        public bool HasNode(string path)
        {
            return this.HasPath(path);
        }

        public void SetCacheContent(bool value)
        {
            this.cacheContent = value;
        }

        public bool GetCacheContent()
        {
            bool result = this.cacheContent;
            return result;
        }

        public AttributeList GetAttributes()
        {
            AttributeList result;
            // Once a node is current, that node's ekc list is returned instead of the parser's own
            // Attributes.
            if (this.CurrentNode != null)
            {
                result = this.CurrentNode.ekc;
            }
            else
            {
                result = this.Attributes;
            }
            return result;
        }

        internal void AddAttribute(string name, string prefix, string namespaceUri, string value)
        {
            this.Attributes.Add(new AttributeEntry(name, prefix, namespaceUri, value));
        }

        /// <summary>
        /// Returns a new empty list rather than null when no node is current.
        /// </summary>
        public AttributeList GetChildNodes()
        {
            AttributeList result;
            if (this.CurrentNode == null)
            {
                result = new AttributeList();
            }
            else
            {
                result = this.CurrentNode.r();
            }
            return result;
        }

        public AttributeList GetNamespaceDeclarations()
        {
            AttributeList result = this.PendingNamespaces;
            return result;
        }

        public string GetNameStartChars()
        {
            string result = (this.nameStartChars != null) ? this.nameStartChars : "";
            return result;
        }

        /// <summary>
        /// Adds flags 6 (start and continue) to every listed character in this parser's own table.
        /// Characters can be added but never removed, and a null or empty string changes nothing,
        /// not even the stored string.
        /// </summary>
        public void SetNameStartChars(string chars)
        {
            if (chars != null && chars.Length != 0)
            {
                this.EnsureOwnCharTable();
                for (int i = 0; i < chars.Length; i++)
                {
                    this.charTable[(int)chars[i]] |= 6;
                }
                this.nameStartChars = chars;
            }
        }

        public string GetNameChars()
        {
            string result = (this.nameChars != null) ? this.nameChars : "";
            return result;
        }

        /// <summary>
        /// Adds only bit 4, so the listed characters may continue a name but still cannot start
        /// one.
        /// </summary>
        public void SetNameChars(string chars)
        {
            if (chars != null && chars.Length != 0)
            {
                this.EnsureOwnCharTable();
                for (int i = 0; i < chars.Length; i++)
                {
                    this.charTable[(int)chars[i]] |= 4;
                }
                this.nameChars = chars;
            }
        }

        public bool GetAllowLeadingDigit()
        {
            bool result = this.allowLeadingDigit;
            return result;
        }

        /// <summary>
        /// Sets or clears bit 2 on '0' to '9' (48..57) and leaves their bit 4 alone. With it on,
        /// &lt;1a&gt; is read in state 2 as a tag instead of as text.
        /// </summary>
        public void SetAllowLeadingDigit(bool value)
        {
            this.EnsureOwnCharTable();
            for (int i = 48; i < 58; i++)
            {
                this.charTable[i] = (byte)(value ? (this.charTable[i] | 2) : (this.charTable[i] & ~2));
            }
            this.allowLeadingDigit = value;
        }

        public bool GetNewlineTracking()
        {
            bool result = this.trackNewlines;
            return result;
        }

        public void SetNewlineTracking(bool value)
        {
            this.trackNewlines = value;
        }

        /// <summary>
        /// DOM nodes keep offsets into CharBuffer, so building one forces content caching and
        /// element tracking. Turning it off also turns caching off but leaves trackElements as it
        /// was.
        /// </summary>
        public void SetBuildDom(bool value)
        {
            this.buildDom = value;
            if (value)
            {
                this.trackElements = true;
                this.cacheContent = true;
            }
            else
            {
                this.cacheContent = false;
            }
        }

        public void SetTrackElements(bool value)
        {
            this.trackElements = value;
        }

        public int GetPosition()
        {
            int result = this.position;
            return result;
        }

        public void AppendText(string text)
        {
            // Appended characters can add nodes, so a remembered path result is dropped.
            this.cachedPath = "";
            if (this.cacheContent)
            {
                this.CharBuffer.Append(text);
            }
            else
            {
                // Compaction runs before the append, so only input that was already scanned can be
                // cut.
                this.CompactBuffer();
                this.CharBuffer.Append(text);
            }
            int length = text.Length;
            // position sits at the old end of the buffer between calls, so position + length is
            // the new end and every appended character is scanned.
            this.Parse(this.position + length);
        }

        /// <summary>
        /// A null array or a negative offset is ignored. A count that runs past the array is cut to
        /// what remains: for a 10-element array, offset 8 and count 5 become count 2.
        /// </summary>
        public void AppendChars(char[] chars, int offset, int count)
        {
            if (chars != null && offset >= 0)
            {
                this.cachedPath = "";
                if (offset + count > chars.Length)
                {
                    count = chars.Length - offset;
                }
                if (this.cacheContent)
                {
                    this.CharBuffer.Append(chars, offset, count);
                }
                else
                {
                    this.CompactBuffer();
                    this.CharBuffer.Append(chars, offset, count);
                }
                this.cachedPath = "";
                this.Parse(this.position + count);
            }
        }

        /// <summary>
        /// Flushes text left at the end of input before clearing. If no text range is marked and
        /// the machine is in text, after markup or in an entity, the range is stretched to
        /// position. For input "abc" with no tags, textStart 0 and textEnd 0 become 0..3, and "abc"
        /// is emitted.
        /// </summary>
        public void ResetForNextDocument()
        {
            if (this.textStart >= this.textEnd && (this.state == 8 || this.state == 0 || this.state == 14))
            {
                this.textEnd = this.position;
            }
            this.FlushText(0);
            this.ResetState();
            this.selectedPath = "";
            this.cachedPath = "";
            this.cachedPathNode = null;
            this.a(null);
        }

        /// <summary>
        /// Returns the buffer range between the current node's R and u. It returns "" when content
        /// is not cached, because compaction may already have removed those characters.
        /// </summary>
        public string GetCurrentNodeText()
        {
            string result;
            if (this.CurrentNode == null || !this.cacheContent)
            {
                result = "";
            }
            else
            {
                result = this.GetBufferRange(this.CurrentNode.R, this.CurrentNode.u);
            }
            return result;
        }

        /// <summary>
        /// Returns the content range eke..ekf of the current node, which backs XContents.
        /// EndElement sets ekf to the '&lt;' of the closing tag, or to eke for an empty element, so
        /// an empty element gives "".
        /// </summary>
        public string GetCurrentContent()
        {
            string result;
            if (this.CurrentNode == null || !this.cacheContent)
            {
                result = "";
            }
            else
            {
                result = this.GetBufferRange(this.CurrentNode.eke, this.CurrentNode.ekf);
            }
            return result;
        }

        public string GetBufferRange(int start, int end)
        {
            string result = this.CharBuffer.ToString(start, end - start);
            return result;
        }

        public string GetCurrentNodeValue()
        {
            string result;
            if (this.CurrentNode == null)
            {
                result = "";
            }
            else
            {
                result = this.CurrentNode.Y();
            }
            return result;
        }

        public string GetCurrentNodeName()
        {
            string result;
            if (this.CurrentNode == null)
            {
                result = "";
            }
            else
            {
                result = this.CurrentNode.q();
            }
            return result;
        }

        public string GetParentNodeValue()
        {
            string result;
            if (this.CurrentNode == null || this.CurrentNode.X() == null)
            {
                result = "";
            }
            else
            {
                result = this.CurrentNode.X().Y();
            }
            return result;
        }

        public string GetCurrentNodeType()
        {
            string result;
            if (this.CurrentNode == null)
            {
                result = "";
            }
            else
            {
                result = this.CurrentNode.T();
            }
            return result;
        }

        /// <summary>
        /// Returns the node's ekd text, built from emitted text, entity expansions and matching
        /// bracketed sections.
        /// </summary>
        public string GetCurrentNodeBuffer()
        {
            string result;
            if (this.CurrentNode == null)
            {
                result = "";
            }
            else
            {
                result = this.CurrentNode.ekd.ToString();
            }
            return result;
        }

        public string GetSelectedValue()
        {
            string result = this.selectedPath;
            return result;
        }

        /// <summary>
        /// Null, "" and "." never match, and without a DOM root no path does. Otherwise the answer
        /// depends on whether ResolvePath finds a node.
        /// </summary>
        public bool HasPath(string path)
        {
            bool result;
            if (path == null || path.Equals("") || path.Equals("."))
            {
                result = false;
            }
            else if (this.RootNode == null)
            {
                result = false;
            }
            else
            {
                result = (this.ResolvePath(path) != null);
            }
            return result;
        }

        /// <summary>
        /// Only absolute paths are served from the cache, because a relative result depends on
        /// CurrentNode. An absolute path loses its leading '/' and starts at RootNode. A relative
        /// path starts at CurrentNode, or at RootNode when nothing is current. The steps are split
        /// on '/' and walked by the node's e method.
        /// </summary>
        public DomNode ResolvePath(string path)
        {
            DomNode result;
            if (path.Equals(this.cachedPath) && this.cachedPath.StartsWith("/"))
            {
                result = this.cachedPathNode;
            }
            else
            {
                this.cachedPath = path;
                bool absolute = false;
                if (path.StartsWith("/"))
                {
                    absolute = true;
                    path = StringUtil.qq(path, 1);
                }
                DomNode node = null;
                if (!absolute && this.CurrentNode != null)
                {
                    node = this.CurrentNode;
                }
                else
                {
                    node = this.RootNode;
                }
                StringTokenizer tokenizer = new StringTokenizer(path, "/");
                if (tokenizer.HasMoreTokens() && node != null)
                {
                    node = node.e(tokenizer, absolute);
                }
                // A null result is cached too. StartElement clears such a failed entry so the path
                // can match a node added later.
                this.cachedPathNode = node;
                result = node;
            }
            return result;
        }

        /// <summary>
        /// Null, "" and "." pass without any check. Any other path must select a node or
        /// Http2Exception 207 is thrown, and SelectPath itself throws 210 when no DOM was built.
        /// </summary>
        public void ValidateXPath(string path)
        {
            if (path != null && !path.Equals("") && !path.Equals("."))
            {
                bool flag = this.SelectPath(path);
                if (!flag)
                {
                    throw new Http2Exception(207, "Invalid XPath.");
                }
            }
        }

        /// <summary>
        /// On success the parser's Attributes and PendingNamespaces are replaced by the node's own
        /// lists, so FindAttribute and GetNamespaceDeclarations then answer for that node. A path
        /// that finds nothing leaves CurrentNode unchanged and returns false.
        /// </summary>
        public bool SelectPath(string path)
        {
            bool result;
            if (path == null || path.Equals("") || path.Equals("."))
            {
                result = false;
            }
            else if (this.RootNode == null)
            {
                throw new Http2Exception(210, "DOM tree unavailable (set BuildDOM to true and reparse).");
            }
            else
            {
                DomNode node = this.ResolvePath(path);
                if (node != null)
                {
                    this.CurrentNode = node;
                    this.Attributes = this.CurrentNode.ekc;
                    this.PendingNamespaces = this.CurrentNode.ekb;
                    if (this.resolveXPathOnSet)
                    {
                        path = node.s();
                    }
                    this.selectedPath = path;
                }
                result = (node != null);
            }
            return result;
        }

        /// <summary>
        /// Reports an entity's expansion as text and appends it to the current node. Empty
        /// expansions are skipped. Both the pending and the text ranges are then closed, so the raw
        /// entity characters are not emitted again.
        /// </summary>
        private void EmitEntityText(string text)
        {
            if (text.Length <= 0)
            {
                return;
            }
            this.EmitText(text);
            if (this.buildDom && this.CurrentNode != null)
            {
                this.CurrentNode.ekd += text;
            }
            this.pendingStart = this.pendingEnd;
            this.textStart = this.textEnd;
        }

        /// <summary>
        /// Emits the textStart..textEnd range according to mode: 0 as text, 1 as whitespace, 2 as
        /// text with its trailing whitespace reported separately, and 3 as text up to trailing
        /// whitespace that stays marked. Only text, never whitespace, is added to the DOM node's
        /// ekd.
        /// </summary>
        private void FlushText(int mode)
        {
            if (this.textStart < this.textEnd)
            {
                switch (mode)
                {
                    case 0:
                        {
                            string text = this.GetMarkedText();
                            this.EmitText(text);
                            if (this.buildDom && this.CurrentNode != null)
                            {
                                this.CurrentNode.ekd += text;
                            }
                            break;
                        }
                    case 1:
                        this.EmitWhitespace(this.GetMarkedText());
                        break;
                    // For "ab  " the backward loop stops after "ab", so "ab" is emitted as text
                    // and the two spaces as whitespace. With preserveWhitespace the loop is
                    // skipped and all four characters are emitted as text.
                    case 2:
                        {
                            int num = this.textEnd;
                            if (!this.preserveWhitespace)
                            {
                                while (num > this.textStart && ((int)this.charTable[(int)this.CharBuffer[num - 1]] & 1) != 0)
                                {
                                    num--;
                                }
                            }
                            if (num > this.textStart)
                            {
                                string text2 = this.CharBuffer.ToString(this.textStart, num - this.textStart);
                                this.EmitText(text2);
                                if (this.buildDom && this.CurrentNode != null)
                                {
                                    this.CurrentNode.ekd += text2;
                                }
                            }
                            if (num < this.textEnd)
                            {
                                this.EmitWhitespace(this.CharBuffer.ToString(num, this.textEnd - num));
                            }
                            break;
                        }
                    // Called at each line feed when newline tracking is on. For "ab \n", "ab" is
                    // emitted and textStart moves to the space, so the whitespace stays marked and
                    // joins whatever text follows. This mode trims whether or not
                    // preserveWhitespace is set.
                    case 3:
                        {
                            int num = this.textEnd;
                            while (num > this.textStart && ((int)this.charTable[(int)this.CharBuffer[num - 1]] & 1) != 0)
                            {
                                num--;
                            }
                            if (num > this.textStart)
                            {
                                string text3 = this.CharBuffer.ToString(this.textStart, num - this.textStart);
                                this.EmitText(text3);
                                this.pendingStart = this.pendingEnd;
                                if (this.buildDom && this.CurrentNode != null)
                                {
                                    this.CurrentNode.ekd += text3;
                                }
                            }
                            this.textStart = num;
                            return;
                        }
                }
                // Closing both ranges marks the text as consumed, which lets CompactBuffer discard
                // it.
                this.pendingStart = this.pendingEnd;
                this.textStart = this.textEnd;
            }
            else if (this.preserveWhitespace || this.state != 8)
            {
                // Nothing was marked, so the text range restarts at position. The exception is
                // right after markup with whitespace trimming, where state 8 has already placed
                // textStart.
                this.textStart = this.position;
            }
        }

        /// <summary>
        /// Recognises the five predefined names (lt, gt, amp, apos, quot) by comparing characters
        /// in the buffer in place, plus numeric references. For any other name nothing is written,
        /// which ExpandEntity treats as an entity to keep raw.
        /// </summary>
        private void DecodeEntity(StringBuilder buffer, int start, int end, TextBuffer output)
        {
            int num = end - start;
            if (num == 2 && buffer[start] == 'l' && buffer[start + 1] == 't')
            {
                output.jO('<');
            }
            else if (num == 2 && buffer[start] == 'g' && buffer[start + 1] == 't')
            {
                output.jO('>');
            }
            else if (num == 3 && buffer[start] == 'a' && buffer[start + 1] == 'm' && buffer[start + 2] == 'p')
            {
                output.jO('&');
            }
            else if (num == 4 && buffer[start] == 'a' && buffer[start + 1] == 'p' && buffer[start + 2] == 'o' && buffer[start + 3] == 's')
            {
                output.jO('\'');
            }
            else if (num == 4 && buffer[start] == 'q' && buffer[start + 1] == 'u' && buffer[start + 2] == 'o' && buffer[start + 3] == 't')
            {
                output.jO('"');
            }
            else if (num > 0 && buffer[start] == '#')
            {
                // '#x' followed by hex digits goes to StringUtil.jb; '#' followed by decimal
                // digits goes to int.Parse, so "#65" gives 'A'. The number is cast to char. Any
                // exception is swallowed and nothing is written, so the entity is kept raw.
                try
                {
                    if (buffer[start + 1] == 'x')
                    {
                        output.jO((char)StringUtil.jb(buffer.ToString(start + 2, end - (start + 2))));
                    }
                    else
                    {
                        output.jO((char)int.Parse(buffer.ToString(start + 1, end - (start + 1))));
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Decodes only when a DOM is built or valueMode is 1. When r() is zero the raw form is
        /// rebuilt: '&amp;', the name, and ';' only if ';' ended it. Without decoding, "&amp;foo;"
        /// stays "&amp;foo;" and "&amp;amp " becomes "&amp;amp", with the space reread by the
        /// caller.
        /// </summary>
        private string ExpandEntity(char terminator)
        {
            TextBuffer buffer = new TextBuffer(16);
            if (this.buildDom || this.valueMode == 1)
            {
                this.DecodeEntity(this.CharBuffer, this.entityStart, this.entityEnd, buffer);
            }
            if (buffer.r() == 0)
            {
                string text = this.GetBufferSlice(this.entityStart, this.entityEnd);
                buffer.jO('&');
                buffer.jO(text);
                if (terminator == ';')
                {
                    buffer.jO(terminator);
                }
            }
            // Unless entity events are disabled, the sink sees the entity name and can replace the
            // text that is returned.
            if (!this.entityEventDisabled)
            {
                string text2 = this.GetBufferSlice(this.entityStart, this.entityEnd);
                this.EmitEntity(text2, buffer);
            }
            string result = buffer.M();
            return result;
        }

        /// <summary>
        /// The tag name ends here. itemStart moves past it for the first attribute, and
        /// attributeName is cleared. With tracking on, namespaceScopes.h() runs first, and the name
        /// is then recorded in OpenElements for EndElement's balance check.
        /// </summary>
        private void EndElementName()
        {
            this.elementName = this.nameExtractor.r(this.CharBuffer, this.itemStart, this.itemEnd);
            this.itemStart = this.position;
            this.attributeName = "";
            if (this.trackElements)
            {
                this.namespaceScopes.h();
                this.OpenElements.AppendItem(this.elementName);
            }
        }

        /// <summary>
        /// Takes the attribute name from itemStart..itemEnd and moves itemStart to position, where
        /// any value scanning begins.
        /// </summary>
        private void EndAttributeName()
        {
            this.attributeName = this.nameExtractor.r(this.CharBuffer, this.itemStart, this.itemEnd);
            this.itemStart = this.position;
        }

        /// <summary>
        /// With tracking on, xmlns and xmlns:p attributes become namespace bindings instead of
        /// attributes. The prefix is the text after ':', or "" for a plain xmlns. Attributes
        /// already collected in the same tag whose d() equals that prefix get the URI through g(),
        /// so a declaration written after its attributes still applies.
        /// </summary>
        private void EndAttribute()
        {
            if (this.trackElements && this.attributeName.StartsWith("xmlns"))
            {
                string prefix = "";
                int num = this.attributeName.IndexOf(":");
                if (num > 0)
                {
                    prefix = StringUtil.qq(this.attributeName, num + 1);
                }
                string text = this.GetItemText();
                NamespaceBinding binding = new NamespaceBinding(text, prefix);
                if (this.recordNamespaces)
                {
                    this.PendingNamespaces.Add(binding);
                }
                this.namespaceScopes.V(binding);
                for (int num2 = 0; num2 < this.Attributes.CountItems(); num2++)
                {
                    AttributeEntry entry = (AttributeEntry)this.Attributes.GetItem(num2);
                    if (entry != null && prefix.Equals(entry.d()))
                    {
                        entry.g(text);
                    }
                }
                this.EmitNamespace(prefix, text);
            }
            else if (this.retainAttributes)
            {
                this.ReportAttribute(this.attributeName, this.GetAttributeValue());
            }
            else
            {
                // CreateAttributeTag throws Http2Exception only when bad attribute prefixes are
                // not ignored. The catch keeps the attribute anyway, under a tag built from the
                // full name.
                ElementTag tag;
                try
                {
                    tag = this.CreateAttributeTag(this.attributeName);
                }
                catch (Http2Exception)
                {
                    tag = new ElementTag(this.attributeName);
                }
                this.AddAttribute(tag.F, tag.q, tag.t, this.GetAttributeValue());
            }
            // Clearing attributeHasEntities means the next value that contains an entity resets
            // attributeValueBuffer before using it.
            this.attributeName = "";
            this.itemStart = this.position;
            this.attributeHasEntities = false;
        }

        /// <summary>
        /// &lt;a/&gt; is reported as a start followed at once by an end, both with isEmpty true.
        /// The DOM node, tag stack and namespace scope therefore open and close in one step.
        /// </summary>
        private void EmitEmptyElement()
        {
            this.StartElement(true);
            this.EndElement(true);
        }

        private void StartElement(bool isEmpty)
        {
            // Only six-character names reach the StringUtil.qh test against "SCRIPT". A match sets
            // inScript until EndElement sees the matching end tag.
            if (this.elementName.Length == 6 && StringUtil.qh("SCRIPT", this.elementName))
            {
                this.inScript = true;
            }
            // With tracking, the namespace is resolved and the tag is pushed on elementTagStack. A
            // DOM-only parse uses a bare tag, stripped of its prefix when keepQualifiedNames is
            // off.
            if (this.buildDom || this.trackElements)
            {
                ElementTag tag;
                if (this.trackElements)
                {
                    tag = this.ResolveElementTag(this.elementName, true);
                }
                else
                {
                    tag = new ElementTag((!this.keepQualifiedNames) ? this.StripPrefix(this.elementName) : this.elementName);
                }
                this.EmitStartElement(tag.q, tag.F, this.elementName, isEmpty);
                if (this.buildDom)
                {
                    // The new node gets the tag, the current attribute and namespace lists, and
                    // the offsets of the '<' and of the position just past the '>'. The first node
                    // becomes RootNode; later nodes are passed to their parent's b method.
                    this.CurrentNode = new DomNode(this.CurrentNode, tag, this.Attributes, this.PendingNamespaces, this.elementStart, this.position);
                    if (this.CurrentNode.X() == null)
                    {
                        this.RootNode = this.CurrentNode;
                    }
                    else
                    {
                        this.CurrentNode.X().b(this.CurrentNode);
                    }
                    // A path that previously resolved to nothing is forgotten, so the next
                    // ResolvePath call searches again with this node in the tree.
                    if (this.cachedPathNode == null && this.cachedPath != null && this.cachedPath.Length > 0)
                    {
                        this.cachedPath = "";
                    }
                }
            }
            else
            {
                this.EmitStartElement("", (!this.keepQualifiedNames) ? this.StripPrefix(this.elementName) : this.elementName, this.elementName, isEmpty);
            }
            // The tag's raw characters count as consumed from here on.
            this.pendingStart = this.pendingEnd;
        }

        private void EndElement(bool isEmpty)
        {
            // Text before the closing tag is flushed first, so it is added to this element's node
            // before CurrentNode moves to the parent.
            this.FlushText(0);
            // For an empty element the name comes from the start tag; otherwise it is read from
            // the range after "</".
            string text = (!isEmpty) ? this.nameExtractor.r(this.CharBuffer, this.itemStart, this.itemEnd) : this.elementName;
            if (this.inScript && StringUtil.qh(text, "SCRIPT"))
            {
                this.inScript = false;
            }
            if (this.buildDom || this.trackElements)
            {
                ElementTag tag;
                if (this.trackElements)
                {
                    tag = this.ResolveElementTag(text, false);
                }
                else
                {
                    tag = new ElementTag((!this.keepQualifiedNames) ? this.StripPrefix(text) : text);
                }
                if (this.buildDom && this.CurrentNode != null)
                {
                    // u gets the position past the closing tag. ekf gets elementStart, the '<' of
                    // "</", or eke for an empty element, so the content range of <a/> is empty.
                    this.CurrentNode.u = this.position;
                    if (isEmpty)
                    {
                        this.CurrentNode.ekf = this.CurrentNode.eke;
                    }
                    else
                    {
                        this.CurrentNode.ekf = this.elementStart;
                    }
                    // With preserveWhitespace on and b() empty, content made only of
                    // whitespace-flag characters, such as the spaces in <a>  </a>, is passed to K.
                    if (this.preserveWhitespace && this.CurrentNode.b().Length == 0 && this.CurrentNode.ekf > this.CurrentNode.eke)
                    {
                        bool flag = true;
                        for (int i = this.CurrentNode.eke; flag && i < this.CurrentNode.ekf; i++)
                        {
                            if (((int)this.charTable[(int)this.CharBuffer[i]] & 1) == 0)
                            {
                                flag = false;
                            }
                        }
                        string text2 = this.GetBufferRange(this.CurrentNode.eke, this.CurrentNode.ekf);
                        if (flag)
                        {
                            this.CurrentNode.K(text2);
                        }
                    }
                }
                // The parent is read before the end event. The root has no parent, so after a
                // complete document CurrentNode stays on the root, and relative paths start there.
                DomNode parentNode = (this.CurrentNode != null) ? this.CurrentNode.X() : null;
                this.EmitEndElement(tag.q, tag.F, text, isEmpty);
                if (this.buildDom && parentNode != null)
                {
                    this.CurrentNode = parentNode;
                }
                if (this.trackElements)
                {
                    // The closing name must equal the last open name exactly, so </A> does not
                    // close <a>; any mismatch throws Http2Exception 201. By this point the DOM has
                    // already moved to the parent.
                    if (this.OpenElements.IsEmpty() || !text.Equals(this.OpenElements.PeekLast()))
                    {
                        throw new Http2Exception(201, "Unbalanced element tag: " + text);
                    }
                    this.OpenElements.RemoveAtIndex(this.OpenElements.CountItems() - 1);
                    // Every binding returned by namespaceScopes.g() gets a namespace-end event
                    // with its T() value before b() is called on the scopes.
                    List<NamespaceBinding> bindings = this.namespaceScopes.g();
                    if (bindings != null)
                    {
                        NamespaceBinding binding = null;
                        for (int i = 0; i < bindings.Count; i++)
                        {
                            binding = bindings[i];
                            this.EmitNamespaceEnd(binding.T());
                        }
                    }
                    this.namespaceScopes.b();
                }
            }
            else
            {
                this.EmitEndElement("", (!this.keepQualifiedNames) ? this.StripPrefix(text) : text, text, isEmpty);
            }
            // Scanning for the next tag starts after this one, and the raw closing tag counts as
            // consumed.
            this.itemStart = this.position;
            this.pendingStart = this.pendingEnd;
        }

        /// <summary>
        /// Text before the comment is flushed first, so events arrive in document order. The
        /// comment text is itemStart..itemEnd, as set by states 19 and 30.
        /// </summary>
        private void EndComment()
        {
            this.FlushText(0);
            this.EmitComment(this.GetItemText());
            this.pendingStart = this.pendingEnd;
        }

        /// <summary>
        /// Handles &lt;?...?&gt;. The body between "&lt;?" and "?&gt;" is emitted whole, and the
        /// name=value pairs after its first space are also extracted. For example, xml
        /// version="1.0" encoding="UTF-8" gives version=1.0 and encoding=UTF-8, and the encoding
        /// value is also stored in declaredEncoding.
        /// </summary>
        private void EndProcessingInstruction()
        {
            this.FlushText(0);
            string text = (this.itemStart < this.itemEnd) ? this.GetBufferSlice(this.itemStart, this.itemEnd) : "";
            int num = text.IndexOf(" ");
            if (num > -1)
            {
                string text2 = StringUtil.qq(text, num + 1);
                RegexMatcher matcher = XmlParser.AttributePattern.h(text2);
                if (matcher.l())
                {
                    do
                    {
                        string text3 = matcher.M(1);
                        string text4 = matcher.M(3);
                        if (StringUtil.qh(text3, "encoding"))
                        {
                            this.declaredEncoding = text4;
                        }
                        if (this.retainAttributes)
                        {
                            this.ReportAttribute(text3, text4);
                        }
                        else
                        {
                            // The pairs are added to Attributes with empty prefix and namespace.
                            // They are present while EmitXmlDeclaration runs and are removed right
                            // after it.
                            this.Attributes.Add(new AttributeEntry(text3, "", "", text4));
                        }
                    }
                    while (matcher.V());
                }
            }
            this.EmitXmlDeclaration(text);
            if (!this.retainAttributes)
            {
                this.Attributes.Clear();
            }
            this.pendingStart = this.pendingEnd;
            this.itemStart = this.position;
        }

        /// <summary>
        /// itemStart sits just after "&lt;!", so &lt;!DOCTYPE html&gt; is reported as "DOCTYPE
        /// html". States 26-28 skipped any quoted literal or bracketed part, so a '&gt;' inside
        /// those did not end the declaration.
        /// </summary>
        private void EndDoctype()
        {
            this.FlushText(0);
            this.EmitDoctype(this.GetItemText());
            this.pendingStart = this.pendingEnd;
        }

        /// <summary>
        /// The name range comes from itemStart/itemEnd and the bracketed body from
        /// textStart/textEnd. The body is added to the node's text only when the name is exactly
        /// "EVDEFEN", compared before trimming.
        /// </summary>
        private void EndEvdeFen()
        {
            string text = this.GetItemText();
            string text2 = "";
            if (this.textEnd > this.textStart)
            {
                text2 = this.GetMarkedText();
            }
            this.EmitEvdeFen(text.Trim(), text2);
            if (this.buildDom && text.Equals("EVDEFEN") && this.CurrentNode != null)
            {
                this.CurrentNode.ekd += text2;
            }
            this.pendingStart = this.pendingEnd;
            this.textStart = this.position;
            this.itemStart = this.position;
        }

        /// <summary>
        /// A start tag pushes a newly resolved tag. An end tag reuses the top tag and pops it when
        /// the top's K equals the closing name; otherwise a new tag is resolved, the stack is left
        /// alone, and EndElement's OpenElements check catches the mismatch. On an empty stack Peek
        /// throws, and that becomes Http2Exception 201.
        /// </summary>
        private ElementTag ResolveElementTag(string name, bool isStart)
        {
            ElementTag tag = null;
            if (isStart)
            {
                tag = this.CreateElementTag(name);
                this.elementTagStack.Push(tag);
            }
            else
            {
                try
                {
                    tag = this.elementTagStack.Peek();
                }
                catch (Exception)
                {
                    throw new Http2Exception(201, "Unbalanced element tag: " + name);
                }
                if (tag.K.Equals(name))
                {
                    this.elementTagStack.Pop();
                }
                else
                {
                    tag = this.CreateElementTag(name);
                }
            }
            return tag;
        }

        /// <summary>
        /// Splits at the first ':' only when it is not the first character, so ":a" has no prefix.
        /// LookupElementNamespace runs even with prefix "" for names without a prefix.
        /// </summary>
        private ElementTag CreateElementTag(string name)
        {
            string text = name;
            int num = text.IndexOf(':');
            string localName;
            string prefix;
            if (num > 0)
            {
                localName = StringUtil.qq(text, num + 1);
                prefix = StringUtil.X(text, 0, num);
            }
            else
            {
                localName = text;
                prefix = "";
            }
            string uri = this.LookupElementNamespace(prefix);
            ElementTag result = new ElementTag(prefix, localName, uri, name);
            return result;
        }

        /// <summary>
        /// An unresolved prefix throws Http2Exception 202 when bad element prefixes are not
        /// ignored. Otherwise the same code and message go to RaiseError, and the element gets an
        /// empty URI.
        /// </summary>
        private string LookupElementNamespace(string prefix)
        {
            string result;
            NamespaceBinding binding = this.namespaceScopes.F(prefix);
            if (binding == null)
            {
                string text = "Unknown element prefix (can't find namespace).";
                if (!this.GetIgnoreBadElementPrefixes())
                {
                    throw new Http2Exception(202, text);
                }
                this.RaiseError(202, text);
                result = "";
            }
            else
            {
                result = binding.T();
            }
            return result;
        }

        /// <summary>
        /// Attributes without a prefix get "" without any lookup, following the XML rule that a
        /// default namespace does not apply to attributes. Unknown prefixes throw 203, or are
        /// reported through RaiseError and given "".
        /// </summary>
        private string LookupAttributeNamespace(string prefix)
        {
            string result;
            if (prefix != null && prefix.Length != 0)
            {
                NamespaceBinding binding = this.namespaceScopes.F(prefix);
                if (binding == null)
                {
                    string text = "Unknown attribute prefix (can't find namespace).";
                    if (!this.GetIgnoreBadAttributePrefixes())
                    {
                        throw new Http2Exception(203, text);
                    }
                    this.RaiseError(203, text);
                    result = "";
                }
                else
                {
                    result = binding.T();
                }
            }
            else
            {
                result = "";
            }
            return result;
        }

        /// <summary>
        /// x:a becomes a. A name whose only ':' is at index 0 is returned unchanged.
        /// </summary>
        private string StripPrefix(string name)
        {
            int num = name.IndexOf(':');
            string result;
            if (num > 0)
            {
                result = StringUtil.qq(name, num + 1);
            }
            else
            {
                result = name;
            }
            return result;
        }

        /// <summary>
        /// Drops already-reported characters from the front of CharBuffer and shifts every offset
        /// left by the same amount. In text state, a text range that began before pendingStart is
        /// kept: with textStart 10 and pendingStart 15, 10 characters go and every offset drops by
        /// 10.
        /// </summary>
        private void CompactBuffer()
        {
            if (this.state == 0 && this.textStart < this.pendingStart)
            {
                this.CharBuffer.Remove(0, this.textStart);
                this.pendingStart = this.textStart;
                this.discardedCount += this.textStart;
            }
            else if (this.pendingStart > 0)
            {
                int num = (this.pendingStart < this.CharBuffer.Length) ? this.pendingStart : this.CharBuffer.Length;
                this.CharBuffer.Remove(0, num);
                this.discardedCount += num;
            }
            if (this.pendingStart > 0)
            {
                // Each offset that lies before the cut is clamped to 0 rather than going negative.
                this.itemStart = ((this.itemStart >= this.pendingStart) ? (this.itemStart - this.pendingStart) : 0);
                this.itemEnd = ((this.itemEnd >= this.pendingStart) ? (this.itemEnd - this.pendingStart) : 0);
                this.textStart = ((this.textStart >= this.pendingStart) ? (this.textStart - this.pendingStart) : 0);
                this.textEnd = ((this.textEnd >= this.pendingStart) ? (this.textEnd - this.pendingStart) : 0);
                this.pendingEnd = ((this.pendingEnd >= this.pendingStart) ? (this.pendingEnd - this.pendingStart) : 0);
                this.position = ((this.position >= this.pendingStart) ? (this.position - this.pendingStart) : 0);
                this.elementStart = ((this.elementStart >= this.pendingStart) ? (this.elementStart - this.pendingStart) : 0);
                this.entityStart = ((this.entityStart >= this.pendingStart) ? (this.entityStart - this.pendingStart) : 0);
                this.entityEnd = ((this.entityEnd >= this.pendingStart) ? (this.entityEnd - this.pendingStart) : 0);
                this.pendingStart = 0;
            }
        }

        /// <summary>
        /// Splits the name at the first ':' past index 0. The URI stored in the tag is whatever
        /// LookupAttributeNamespace returns for the prefix, "" when there is none.
        /// </summary>
        private ElementTag CreateAttributeTag(string name)
        {
            string text = name;
            string uri = "";
            string prefix = "";
            int num = name.IndexOf(':');
            if (num > 0)
            {
                prefix = StringUtil.X(name, 0, num);
                if (prefix.Equals("xml"))
                {
                    uri = "http://www.w3.org/XML/1998/namespace";
                }
                text = StringUtil.qq(name, num + 1);
            }
            uri = this.LookupAttributeNamespace(prefix);
            ElementTag result = new ElementTag(prefix, text, uri, name);
            return result;
        }

        /// <summary>
        /// Scans up to end, then, when checkPendingException is on, calls o() once per chunk.
        /// </summary>
        private void Parse(int end)
        {
            this.ParseTo(end);
            if (this.checkPendingException)
            {
                this.o();
            }
        }

        /// <summary>
        /// Advances the machine one character at a time from position to end. Each scanning loop
        /// returns when it reaches end, keeping state and offsets so the next chunk resumes in the
        /// middle of a token. Where position is decremented, the next pass rereads the current
        /// character under the new state. States 8, 2 and 13 run a step here first and may change
        /// state, and then the switch handles the same character again.
        /// </summary>
        private void ParseTo(int end)
        {
            while (this.position != end)
            {
                char c = this.CharBuffer[this.position++];
                // After markup, whitespace is skipped. The run is reported as whitespace when a
                // tag follows or when whitespace is not preserved; otherwise it stays in the text
                // range and becomes part of the following text.
                if (this.state == 8)
                {
                    while ((this.charTable[c] & 1) != 0)
                    {
                        if (this.position == end)
                        {
                            return;
                        }
                        c = this.CharBuffer[this.position++];
                    }
                    if (c == '<' || !this.preserveWhitespace)
                    {
                        this.pendingEnd = this.position - 1;
                        this.textEnd = this.position - 1;
                        this.itemStart = this.position - 1;
                        this.FlushText(1);
                    }
                    this.state = 0;
                }
                else if (this.state == 2)
                {
                    // This is the character after '<'. Anything that cannot start a name and is
                    // not '/', '?' or '!' makes the '<' plain text: in "a < b" textStart is pulled
                    // back to the '<' and the space is reread in state 0.
                    this.elementStart = this.position - 2;
                    if ((this.charTable[c] & 2) == 0 && c != '/' && c != '?' && c != '!')
                    {
                        this.textStart = this.position - 2;
                        this.state = 0;
                        this.position--;
                        continue;
                    }
                    this.state = 1;
                }
                else if (this.state == 13)
                {
                    // Closing tag name. If the character right after "</" cannot start a name, the
                    // sequence goes back to text. Otherwise name characters are skipped, and the
                    // first character after the name goes to state 29.
                    if (this.CharBuffer[this.position - 2] == '/' && (this.charTable[c] & 2) == 0)
                    {
                        this.textStart--;
                        this.state = 0;
                        this.position--;
                        continue;
                    }
                    while ((this.charTable[c] & 4) != 0)
                    {
                        if (this.position == end)
                        {
                            return;
                        }
                        c = this.CharBuffer[this.position++];
                    }
                    this.state = 29;
                    this.itemEnd = this.position - 1;
                }
                switch (this.state)
                {
                    // Text runs to '<' or '&', unless skipEntities is set. '&' closes the text
                    // range before the entity. '<' closes it, flushes it in mode 2 so trailing
                    // blanks become a whitespace event, and starts a tag.
                    case 0:
                        while (c != '<' && (c != '&' || this.skipEntities))
                        {
                            if (c == '\n' && this.trackNewlines)
                            {
                                this.pendingEnd = this.position;
                                this.textEnd = this.position;
                                this.FlushText(3);
                            }
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        if (c == '&')
                        {
                            this.textEnd = this.position - 1;
                            this.entityStart = this.position;
                            this.state = 14;
                        }
                        else
                        {
                            this.pendingEnd = this.position - 1;
                            this.textEnd = this.position - 1;
                            this.itemStart = this.position;
                            this.FlushText(2);
                            this.state = 2;
                            if (!this.retainAttributes)
                            {
                                // A new list is allocated rather than cleared, so a list already
                                // passed to a DomNode or returned by GetAttributes is not emptied
                                // by the next tag.
                                this.Attributes = new AttributeList();
                            }
                        }
                        break;
                    // After the name characters: '!' leads to comments and declarations, '?' to
                    // instructions, and '/' right after '<' to a closing tag. Inside a script,
                    // other tags go back to text. Otherwise the name ends here; '>' completes the
                    // start tag at once, and anything else moves on to attributes in state 3.
                    case 1:
                        while ((this.charTable[c] & 4) != 0)
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        this.pendingEnd = this.position;
                        if (c == '!')
                        {
                            this.itemStart = this.position;
                            this.FlushText(0);
                            this.state = 22;
                        }
                        else if (c == '?')
                        {
                            this.itemStart = this.position;
                            this.FlushText(0);
                            this.state = 21;
                        }
                        else if (c == '/' && this.CharBuffer[this.position - 2] == '<')
                        {
                            this.state = 13;
                            this.itemStart = this.position;
                        }
                        else if (this.inScript)
                        {
                            this.textStart--;
                            this.state = 0;
                            this.position--;
                        }
                        else
                        {
                            this.itemEnd = this.position - 1;
                            this.EndElementName();
                            if (c == '>')
                            {
                                this.textStart = this.position;
                                if (this.CharBuffer[this.position - 2] == '/')
                                {
                                    this.EmitEmptyElement();
                                }
                                else
                                {
                                    this.StartElement(false);
                                }
                                this.state = 8;
                            }
                            else
                            {
                                this.state = 3;
                            }
                        }
                        break;
                    // Between attributes, whitespace and '/' are skipped, so <br /> reaches '>'
                    // with '/' just before it and is reported as empty. Any other character starts
                    // an attribute name at position - 1.
                    case 3:
                        while ((this.charTable[c] & 1) != 0 || c == '/')
                        {
                            this.textStart = this.position;
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        if (c == '>')
                        {
                            this.pendingEnd = this.position;
                            this.textStart = this.position;
                            if (this.CharBuffer[this.position - 2] == '/')
                            {
                                this.EmitEmptyElement();
                            }
                            else
                            {
                                this.StartElement(false);
                            }
                            this.state = 8;
                        }
                        else
                        {
                            this.itemStart = this.position - 1;
                            this.state = 4;
                        }
                        break;
                    // Attribute name, ended by whitespace, '>', '=' or '/'. A name followed
                    // directly by '>' or '/' has no value, as in <input checked>, and ends at
                    // once.
                    case 4:
                        {
                            while ((this.charTable[c] & 1) == 0 && c != '>' && c != '=' && c != '/')
                            {
                                if (this.position == end)
                                {
                                    return;
                                }
                                c = this.CharBuffer[this.position++];
                            }
                            bool isSpace = (this.charTable[c] & 1) != 0;
                            bool isClose = c == '>';
                            bool isEquals = c == '=';
                            this.itemEnd = this.position - 1;
                            this.EndAttributeName();
                            if (isSpace)
                            {
                                this.state = 5;
                                this.itemStart = this.position;
                            }
                            else if (isEquals)
                            {
                                this.state = 6;
                            }
                            else
                            {
                                this.itemEnd = this.position - 1;
                                this.EndAttribute();
                                if (isClose)
                                {
                                    this.textStart = this.position;
                                    if (this.CharBuffer[this.position - 2] == '/')
                                    {
                                        this.EmitEmptyElement();
                                    }
                                    else
                                    {
                                        this.StartElement(false);
                                    }
                                    this.state = 8;
                                }
                                else
                                {
                                    this.state = 5;
                                }
                            }
                            break;
                        }
                    // After a name and whitespace, '=' still introduces a value, as in a = "1".
                    // '>' or any other character ends a valueless attribute, and another character
                    // also starts the next name.
                    case 5:
                        while ((this.charTable[c] & 1) != 0)
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        this.itemStart = this.position - 1;
                        if (c == '>')
                        {
                            this.pendingEnd = this.position;
                            this.itemEnd = this.position - 1;
                            this.EndAttribute();
                            if (this.CharBuffer[this.position - 2] == '/')
                            {
                                this.EmitEmptyElement();
                            }
                            else
                            {
                                this.StartElement(false);
                            }
                            this.state = 8;
                        }
                        else if (c == '=')
                        {
                            this.state = 6;
                        }
                        else
                        {
                            this.itemEnd = this.position - 1;
                            this.EndAttribute();
                            this.itemStart = this.position - 1;
                            this.state = 4;
                        }
                        break;
                    // After '=': a quote opens a quoted value, '&' opens an unquoted value that
                    // begins with an entity, and anything else opens an unquoted value. A '>' here
                    // throws when tracking; otherwise the attribute ends at the '>'.
                    case 6:
                        while ((this.charTable[c] & 1) != 0)
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        if (c == '>')
                        {
                            if (this.trackElements)
                            {
                                throw new Http2Exception(204, "Invalid XML markup.");
                            }
                            this.pendingEnd = this.position;
                            this.itemEnd = this.position - 1;
                            this.EndAttribute();
                            if (this.CharBuffer[this.position - 2] == '/')
                            {
                                this.EmitEmptyElement();
                            }
                            else
                            {
                                this.StartElement(false);
                            }
                            this.state = 8;
                        }
                        else if (c == '\'')
                        {
                            this.state = 11;
                            this.itemStart = this.position;
                        }
                        else if (c == '"')
                        {
                            this.state = 12;
                            this.itemStart = this.position;
                        }
                        else if (c == '&')
                        {
                            this.state = 15;
                            this.entityStart = this.position;
                            this.attributeHasEntities = true;
                            this.attributeValueBuffer.M(0);
                        }
                        else
                        {
                            this.itemStart = this.position - 1;
                            this.state = 7;
                        }
                        break;
                    // Unquoted value, up to '&', whitespace or '>'. In <a b=c/> the '/' before '>'
                    // is cut from the value, which is "c", and the element is reported as empty.
                    case 7:
                        while (c != '&' && (this.charTable[c] & 1) == 0 && c != '>')
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        if (c == '&')
                        {
                            if (!this.attributeHasEntities)
                            {
                                this.attributeHasEntities = true;
                                this.attributeValueBuffer.M(0);
                            }
                            this.itemEnd = this.position - 1;
                            this.state = 15;
                            this.entityStart = this.position;
                        }
                        else
                        {
                            bool isClose = c == '>';
                            this.itemEnd = this.position - 1;
                            bool selfClosing = this.CharBuffer[this.position - 2] == '/';
                            if (isClose && selfClosing)
                            {
                                this.itemEnd = this.position - 2;
                            }
                            this.pendingEnd = this.position;
                            this.EndAttribute();
                            if (isClose)
                            {
                                this.textStart = this.position;
                                if (selfClosing)
                                {
                                    this.EmitEmptyElement();
                                }
                                else
                                {
                                    this.StartElement(false);
                                }
                                this.state = 8;
                            }
                            else
                            {
                                this.state = 3;
                            }
                        }
                        break;
                    // Single-quoted value, read up to the closing quote. '&' marks the literal
                    // part before it and switches to state 16. The closing quote ends the
                    // attribute and returns to state 3.
                    case 11:
                        while (c != '\'' && (c != '&' || this.skipEntities))
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        if (c == '&')
                        {
                            if (!this.attributeHasEntities)
                            {
                                this.attributeHasEntities = true;
                                this.attributeValueBuffer.M(0);
                            }
                            this.itemEnd = this.position - 1;
                            this.entityStart = this.position;
                            this.state = 16;
                        }
                        else
                        {
                            this.itemEnd = this.position - 1;
                            this.EndAttribute();
                            this.state = 3;
                        }
                        break;
                    // Double-quoted value, handled like state 11 but ending at '"' and using state
                    // 17 for entities.
                    case 12:
                        while (c != '"' && (c != '&' || this.skipEntities))
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        if (c == '&')
                        {
                            if (!this.attributeHasEntities)
                            {
                                this.attributeHasEntities = true;
                                this.attributeValueBuffer.M(0);
                            }
                            this.itemEnd = this.position - 1;
                            this.entityStart = this.position;
                            this.state = 17;
                        }
                        else
                        {
                            this.itemEnd = this.position - 1;
                            this.EndAttribute();
                            this.state = 3;
                        }
                        break;
                    // Entity in text: name characters and '#' are read up to the terminator. Text
                    // before '&' is flushed first, and the expansion is emitted as text. A
                    // terminator other than ';' is reread as text, so "a &b c" gives "a ", then
                    // "&b", then " c".
                    case 14:
                        {
                            while ((this.charTable[c] & 4) != 0 || c == '#')
                            {
                                if (this.position == end)
                                {
                                    return;
                                }
                                c = this.CharBuffer[this.position++];
                            }
                            this.pendingEnd = this.position;
                            this.entityEnd = this.position - 1;
                            this.FlushText(0);
                            string expanded = this.ExpandEntity(c);
                            this.textEnd = this.position;
                            this.EmitEntityText(expanded);
                            this.state = 0;
                            if (c != ';')
                            {
                                this.textStart--;
                                this.position--;
                            }
                            break;
                        }
                    // Entity inside an unquoted value. The literal part before it and the
                    // expansion are appended to attributeValueBuffer, and scanning continues in
                    // state 7. After ';' the literal range restarts past it; any other terminator
                    // is reread.
                    case 15:
                        {
                            while ((this.charTable[c] & 4) != 0 || c == '#')
                            {
                                if (this.position == end)
                                {
                                    return;
                                }
                                c = this.CharBuffer[this.position++];
                            }
                            this.pendingEnd = this.position;
                            this.entityEnd = this.position - 1;
                            string expanded = this.ExpandEntity(c);
                            if (this.itemEnd > this.itemStart)
                            {
                                this.attributeValueBuffer.jO(this.GetBufferSlice(this.itemStart, this.itemEnd));
                            }
                            this.attributeValueBuffer.jO(expanded);
                            this.state = 7;
                            if (c != ';')
                            {
                                this.position--;
                            }
                            else
                            {
                                this.itemStart = this.position;
                            }
                            break;
                        }
                    // Entity inside a single-quoted value, as in state 15 but returning to state
                    // 11. Setting itemStart to entityEnd keeps a terminator other than ';' in the
                    // value.
                    case 16:
                        {
                            while ((this.charTable[c] & 4) != 0 || c == '#')
                            {
                                if (this.position == end)
                                {
                                    return;
                                }
                                c = this.CharBuffer[this.position++];
                            }
                            this.pendingEnd = this.position;
                            this.entityEnd = this.position - 1;
                            string expanded = this.ExpandEntity(c);
                            this.attributeValueBuffer.jO(this.GetBufferSlice(this.itemStart, this.itemEnd));
                            this.attributeValueBuffer.jO(expanded);
                            this.itemStart = (this.itemEnd = this.entityEnd);
                            this.state = 11;
                            if (c != ';')
                            {
                                this.position--;
                            }
                            else
                            {
                                this.itemStart = this.position;
                            }
                            break;
                        }
                    // Same as state 16 for double quotes: title="a&b c" is built from "a", the raw
                    // "&b" and " c" into "a&b c".
                    case 17:
                        {
                            while ((this.charTable[c] & 4) != 0 || c == '#')
                            {
                                if (this.position == end)
                                {
                                    return;
                                }
                                c = this.CharBuffer[this.position++];
                            }
                            this.pendingEnd = this.position;
                            this.entityEnd = this.position - 1;
                            string expanded = this.ExpandEntity(c);
                            this.attributeValueBuffer.jO(this.GetBufferSlice(this.itemStart, this.itemEnd));
                            this.attributeValueBuffer.jO(expanded);
                            this.itemStart = (this.itemEnd = this.entityEnd);
                            this.state = 12;
                            if (c != ';')
                            {
                                this.position--;
                            }
                            else
                            {
                                this.itemStart = this.position;
                            }
                            break;
                        }
                    // The closing tag had something other than whitespace or '>' after its name.
                    // That throws when tracking; otherwise characters are skipped through the next
                    // '>'.
                    case 18:
                        if (this.trackElements)
                        {
                            throw new Http2Exception(204, "Invalid XML markup.");
                        }
                        if (c == '>')
                        {
                            this.state = 0;
                        }
                        break;
                    // After "<!-", a second '-' opens a comment whose text starts right after it.
                    // Anything else is handled as a declaration.
                    case 19:
                        if (c == '-')
                        {
                            this.itemStart = this.position;
                            this.state = 20;
                        }
                        else
                        {
                            this.state = 23;
                        }
                        break;
                    // Comment body. A '-' moves to state 30, which needs a second '-' to end the
                    // comment, and a lone '-' returns here. For <!--x--> the comment text is "x".
                    case 20:
                        while (c != '-')
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        this.state = 30;
                        break;
                    // Instruction body up to "?>". The character before each '>' is checked, so a
                    // plain '>' inside the body does not end it.
                    case 21:
                        while (c != '>' || this.CharBuffer[this.position - 2] != '?')
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        this.pendingEnd = this.position;
                        this.itemEnd = this.position - 2;
                        this.EndProcessingInstruction();
                        this.state = 8;
                        break;
                    // After "<!": '[' starts a bracketed section whose name follows, '-' a
                    // possible comment, and '>' an empty "<!>" that is dropped. Anything else is a
                    // declaration.
                    case 22:
                        if (c == '[')
                        {
                            this.itemStart = this.position;
                            this.state = 25;
                        }
                        else if (c == '-')
                        {
                            this.state = 19;
                        }
                        else if (c == '>')
                        {
                            this.textStart = this.position;
                            this.state = 8;
                        }
                        else
                        {
                            this.state = 23;
                        }
                        break;
                    // Declaration up to '>'. A quote or '[' diverts to states 26-28, which skip to
                    // the closing character, so a '>' inside a quoted literal or the bracketed
                    // part does not end the declaration.
                    case 23:
                        while (c != '>' && c != '[' && c != '"' && c != '\'')
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        if (c == '>')
                        {
                            this.pendingEnd = this.position;
                            this.itemEnd = this.position - 1;
                            this.EndDoctype();
                            this.state = 8;
                        }
                        else if (c == '[')
                        {
                            this.state = 28;
                        }
                        else if (c == '"')
                        {
                            this.state = 27;
                        }
                        else
                        {
                            this.state = 26;
                        }
                        break;
                    // Section body up to "]]>". textEnd stops before the two ']' characters, so
                    // the body excludes them.
                    case 24:
                        while (c != '>' || this.CharBuffer[this.position - 2] != ']' || this.CharBuffer[this.position - 3] != ']')
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        this.pendingEnd = this.position;
                        this.textEnd = this.position - 3;
                        this.EndEvdeFen();
                        this.state = 0;
                        break;
                    // Section name after "<![", read up to the inner '[', after which the body
                    // follows in state 24. For <![N[b]]> the name is "N" and the body "b"; a "]>"
                    // before any '[' ends a section that has no body.
                    case 25:
                        while (c != '[' && (c != '>' || this.CharBuffer[this.position - 2] != ']'))
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        if (c == '[')
                        {
                            this.state = 24;
                            this.textStart = this.position;
                            this.itemEnd = this.position - 1;
                        }
                        else
                        {
                            this.pendingEnd = this.position;
                            this.itemEnd = this.position - 2;
                            this.EndEvdeFen();
                            this.state = 0;
                        }
                        break;
                    // States 26, 27 and 28 skip to the closing ', " or ] and then return to the
                    // declaration in state 23.
                    case 26:
                        while (c != '\'')
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        this.state = 23;
                        break;
                    case 27:
                        while (c != '"')
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        this.state = 23;
                        break;
                    case 28:
                        while (c != ']')
                        {
                            if (this.position == end)
                            {
                                return;
                            }
                            c = this.CharBuffer[this.position++];
                        }
                        this.state = 23;
                        break;
                    // Waits for the first non-blank character after a closing name. The element
                    // ends there, and anything other than '>' sends the rest to state 18.
                    case 29:
                        if ((this.charTable[c] & 1) == 0)
                        {
                            this.pendingEnd = this.position;
                            this.EndElement(false);
                            this.state = (c != '>') ? 18 : 8;
                        }
                        break;
                    // Second '-' of the comment end. itemEnd is set to the first dash, so the
                    // dashes are excluded from the comment text, and only '>' may follow in state
                    // 31.
                    case 30:
                        if (c == '-')
                        {
                            this.pendingEnd = this.position + 1;
                            this.itemEnd = this.position - 2;
                            this.EndComment();
                            this.state = 31;
                        }
                        else
                        {
                            this.state = 20;
                        }
                        break;
                    // After the closing "--", only '>' is accepted, and anything else throws
                    // Http2Exception 204. With htmlComments, blanks are skipped and a '-' goes
                    // back to state 19 to start another dash pair.
                    case 31:
                        if (this.htmlComments)
                        {
                            if (c == '-')
                            {
                                this.state = 19;
                                continue;
                            }
                            if (char.IsWhiteSpace(c))
                            {
                                continue;
                            }
                        }
                        if (c != '>')
                        {
                            throw new Http2Exception(204, "Invalid XML: extra characters in comment declaration.");
                        }
                        this.textStart = this.position;
                        this.state = 8;
                        break;
                }
            }
        }

        /// <summary>
        /// Copies the shared CharFlags into a private table the first time a character setter runs.
        /// Later calls find charTable already separate and do nothing.
        /// </summary>
        private void EnsureOwnCharTable()
        {
            if (this.charTable == XmlParser.CharFlags)
            {
                this.charTable = new byte[XmlParser.CharFlags.Length];
                ArrayUtilities.CopyBytes(XmlParser.CharFlags, 0, this.charTable, 0, XmlParser.CharFlags.Length);
            }
        }

        /// <summary>
        /// Every Emit method forwards to the matching sink method and does nothing when no
        /// ITextSink was given.
        /// </summary>
        public void EmitText(string text)
        {
            if (this.sink != null)
            {
                this.sink.WriteLine(text);
            }
        }

        public void EmitNamespace(string prefix, string uri)
        {
            if (this.sink != null)
            {
                this.sink.Iv(prefix, uri);
            }
        }

        public void EmitNamespaceEnd(string prefix)
        {
            if (this.sink != null)
            {
                this.sink.HI(prefix);
            }
        }

        public void EmitWhitespace(string text)
        {
            if (this.sink != null)
            {
                this.sink.HE(text);
            }
        }

        /// <summary>
        /// The sink gets the expansion in a one-element array. After the call, value is refilled
        /// from array2[0], so whatever the sink puts there is what ExpandEntity returns.
        /// </summary>
        public void EmitEntity(string name, TextBuffer value)
        {
            if (this.sink != null)
            {
                string[] array = new string[1];
                array[0] = value.M();
                string[] array2 = array;
                this.sink.Iw(name, array2);
                value.M(0);
                value.jO(array2[0]);
            }
        }

        public void EmitStartElement(string namespaceUri, string localName, string qualifiedName, bool isEmpty)
        {
            if (this.sink != null)
            {
                this.sink.Dk(namespaceUri, localName, qualifiedName, isEmpty);
            }
        }

        public void EmitEndElement(string namespaceUri, string localName, string qualifiedName, bool isEmpty)
        {
            if (this.sink != null)
            {
                this.sink.DQ(namespaceUri, localName, qualifiedName, isEmpty);
            }
        }

        public void ReportAttribute(string name, string value)
        {
        }

        public void EmitXmlDeclaration(string text)
        {
            if (this.sink != null)
            {
                this.sink.Hc(text);
            }
        }

        public void EmitComment(string text)
        {
            if (this.sink != null)
            {
                this.sink.WriteHeader(text);
            }
        }

        public void EmitEvdeFen(string name, string text)
        {
            if (this.sink != null)
            {
                this.sink.If(name, text);
            }
        }

        public void EmitDoctype(string text)
        {
            if (this.sink != null)
            {
                this.sink.HO(text);
            }
        }

        /// <summary>
        /// Prefix errors that the ignore flags downgrade arrive here. They are passed only to the
        /// sink, and without a sink nothing records them.
        /// </summary>
        public override void RaiseError(int code, string message)
        {
            if (this.sink != null)
            {
                this.sink.II(code, message);
            }
        }
    }
}
