/*
 * Turns query result records into Atom XML. Initialize reads the request options into several
 * fields: the base URI, the column-to-exposed-name mappings, the selected and expanded fields, and
 * the key columns. WriteRecord writes the feed header once, on the first record, and passes each
 * record to WriteEntry; WriteEnd closes the document. BuildEntry assembles each entry in a reused
 * buffer, using WriteKeyPredicate, ResolveEdmType and WriteProperty. When IsFeedFormat is set, no
 * feed wrapper is written and at most one entry is held until the end; otherwise entries stream
 * out. A response status is applied once, before the first flush or when completing with an error.
 */
using System;

namespace Licensing 
{

	internal class AtomFeedWriter : ODataWriterBase
	{

		 /// <summary>
		 /// Calls BeginFeed when no header was written and the writer is not in single-entry mode,
		 /// so that a zero-record result still has an opening feed element for WriteFeedFooter to
		 /// close.
		 /// </summary>
		 public override void WriteEnd(ExecutionContext context) {
			bool started;
			started = bkl || IsFeedFormat;
			if (!started) {
				BeginFeed(context, null);
			}
			WriteFeedFooter(context);
		}

		 public override void Initialize(ExecutionContext context) {
			base.Initialize(context);
			ScriptBlock script;
			string operationName;
			int rscIndex;
			string allowed;
			string[] parts;
			int index;
			string[] columnParts;
			string columnName;
			string columnType;
			string exposedName;
			string list;
			string selectedName;
			string expandName;
			ItemList2<string> expandFields;
			EntityProperty property;
			int keyCount;
			string keyName;
			// A true IsFeedFormat selects single-entry output. In that mode WriteEntry accepts
			// only one record and WriteFeedFooter emits just that entry, with no feed wrapper.
			if ( NameCheck.a("FormatAsEntry", context.bpt) ) {
				IsFeedFormat = true;
			}
			if ( RequestOptions == null ) {
				RequestOptions = context.e();
			}
			// httpMethod is kept for ApplyStatusCode, which chooses 201, 200 or 204 from it.
			httpMethod = RequestOptions.d("data:httpmethod");
			// base.j comes from the script block when context.bpt.bjm reports items; otherwise it
			// comes from the _opname lookup. If neither supplies one, base.j keeps its earlier
			// value.
			if ( context.bpt.bjm.X() > 0 ) {
				script = (ScriptBlock)context.bpt.bjm.M();
				if ( script != null ) {
					base.j = script.GetInfo();
				}
			} else {
				operationName = this.RequestOptions.yv("_opname", false);
				if ( operationName != null ) {
					base.j = (ServiceInfo) context.bpt.t.q(operationName);
				}
			}
			if ( this.RequestOptions != null && this.RequestOptions.d("odata:title") != null ) {
				ResourceName = this.RequestOptions.d("odata:title");
				BaseUri = RequestOptions.d("odata:link");
				// Falls back to an empty string so that the IndexOf call below never runs on null.
				if (!(BaseUri != null) ) {
					this.BaseUri = "";
				}
				// rscIndex + 4 is the position just past ".rsc", so the URI is cut there and given
				// a trailing slash. A match at index 10, for example, passes 14 as the end.
				rscIndex = BaseUri.IndexOf(".rsc");
				if ( rscIndex > -1 ) {
					this.BaseUri = StringUtil2.i(this.BaseUri, 0, rscIndex + 4) + "/";
				}
				// BaseUri feeds xml:base, every entry and inline id, paging links and the Location
				// header, so this extra segment appears in all of them.
				allowed = AllowDirective.d(RequestContext.q());
				if ( !ExpressionUtil.qV(allowed) ) {
					BaseUri = BaseUri + "@" + allowed + "/";
				}
			}
			// Namespace declarations are gathered only for single-entry mode. There, BuildEntry
			// places them on the entry element because no feed element carries them.
			if ( IsFeedFormat && namespaceAttributes != null ) {
				namespaceAttributes.cw("").cw(J()).cw("\"");
				namespaceAttributes.cw("").cw("http://www.w3.org/2005/Atom").cw("\"");
				namespaceAttributes.cw("").cw(h()).cw("\"");
				namespaceAttributes.cw("").cw("http://www.melmetro.com/ns?MirorelOps/v2/").cw("\"");
				namespaceAttributes.cw("").cw(NameCheck.u(BaseUri)).cw("\"");
			}
			// Each comma-separated part is split on '@' and must yield at least three pieces, or
			// the indexing below throws. An empty third piece makes the column name the exposed
			// name.
			if ( !ExpressionUtil.qV(RequestOptions.d("priv:columninfo"))) {
				parts = ExpressionUtil.qV(RequestOptions.d("priv:columninfo"),",");
				for (index = 0;index < parts.Length;index++) {
					columnParts = ExpressionUtil.qV(parts[index],"@");
					columnName = columnParts[0];
					columnType = columnParts[1];
					exposedName = columnParts[2];
					if ( ExpressionUtil.qV(exposedName) ) {
						exposedName = columnName;
					}
					// Keys are lower-cased column names; GetFieldMapping, GetExposedName and
					// GetFieldTypeName all look them up the same way.
					FieldMappings.q(columnName.ToLower(), new AtomFeedWriter.FieldMapping(exposedName,columnType));
				}
			}
			// SelectedFields is keyed by the lower-cased exposed name, or by the raw name when no
			// mapping exists, and keeps the original spelling as its value. BuildEntry later
			// matches property names against these keys.
			list = this.RequestOptions.yv("odata:select",true);
			if ( !NameCheck.M(list) ) {
				parts = ExpressionUtil.qW(list,true);
				for (index = 0;index < parts.Length;index++) {
					selectedName = GetExposedName(parts[index].ToLower());
					if ( NameCheck.M(selectedName) ) {
						selectedName = parts[index];
					}
					SelectedFields.q(selectedName.ToLower(),parts[index]);
				}
			}
			// Each entry must contain a colon, because IndexOf returns -1 otherwise and
			// Substring(0, -1) throws. Entries are grouped under the text before the first colon
			// and keep their full text.
			list = this.RequestOptions.yv("odata:expand_select",true);
			if ( !NameCheck.M(list)) {
				parts = ExpressionUtil.qW(list,true);
				for (index = 0;index < parts.Length;index++) {
					expandName = parts[index].Substring(0, parts[index].IndexOf(':'));
					if ( !ExpandedProperties.ContainsKey(expandName) ) {
						ExpandedProperties.q(expandName,new ItemList2<string>());
					}
					expandFields = (ItemList2<string>)ExpandedProperties.q(expandName);
					expandFields.Add(parts[index]);
				}
			}
			// In dynamic mode the property names come from each record rather than from
			// FieldMappings.
			UseDynamicSchema = (SelectedFields.M() <= 0 && ODataWriterBase.J(base.j));
			if ( base.j != null && !UseDynamicSchema ) {
				for (index = 0;index < base.j.bpa.g();index++) {
					property = (EntityProperty) base.j.bpa.g(index);
					columnName = property.n;
					exposedName = property.I;
					if ( ExpressionUtil.qV(exposedName) ) {
						exposedName = columnName;
					}
					columnType = property.B;
					FieldMappings.q(columnName.ToLower(), new AtomFeedWriter.FieldMapping(exposedName,columnType));
					if ( property.y ) {
						keyColumns.Add(columnName);
					}
				}
			} else {
				// Without schema mappings, key names come from the repeated odata:key option, read
				// with 1-based indexes.
				if ( this.RequestOptions.o("odata:key") > 0 ) {
					keyCount = this.RequestOptions.o("odata:key");
					for (index = 1;index <= keyCount;index++) {
						keyColumns.Add(this.RequestOptions.T("odata:key",index));
					}
				}
			}
			// A key written as "prefix:col" is replaced by StringUtil2.b applied from the position
			// after its first colon.
			for (index = 0;index < keyColumns.V();index++) {
				keyName = keyColumns.n(index);
				if ( keyName != null ) {
					if ( keyName.IndexOf(':') > -1 ) {
						keyColumns.C(StringUtil2.b(keyName,keyName.IndexOf(':') + 1),index);
					}
				}
			}
			// Top defaults to -1. In WriteRecord only a value of 0 suppresses entries; other
			// values do not cap the count here.
			Top = ExpressionUtil.qq(RequestOptions.d("odata:top"),-1);
		}

		 /// <summary>
		 /// BeginFeed sets bkl, so the header is written at most once and receives the first
		 /// record.
		 /// </summary>
		 public override void WriteRecord(ExecutionContext context, CallParams record) {
			bool write;
			if ( !(bkl || IsFeedFormat) ) {
				BeginFeed(context,record);
			}
			write = true;
			if ( Top == 0 ) {
				write = false;
			}
			if ( write ) {
				WriteEntry(context,record);
			}
		}

		/// <summary>
		/// Builds the parenthesised key used in entry ids, edit links and the Location header, and
		/// the matching EntryTitle. For example, a single int key of 5 gives "(5)" with title "5".
		/// String key a='x' plus int key b=3 gives "(a='x',b=3)" with title "x,3".
		/// </summary>
		protected internal void WriteKeyPredicate(CallParams record) {
			// KeyPredicate is shared across entries and is read later by ApplyStatusCode, so it
			// holds the last record's key.
			KeyPredicate.l(0);
			KeyPredicate.cw("(");
			EntryTitle = "";
			int keyCount = 0;
			for (int index = 0;index < keyColumns.V();index++) {
				if ( keyColumns.n(index) != null ) {
					keyCount++;
				}
			}
			if ( keyCount > 0 ) {
				for (int index = 0;index < keyColumns.V();index++) {
					string keyName;
					keyName = keyColumns.n(index);
					if ( keyName != null ) {
						string keyValue;
						keyValue = record.d(keyName);
						// A missing key value falls back to EntryCount, which WriteEntry has
						// already incremented, so the first record uses 1.
						if ( keyValue == null ) {
							keyValue = EntryCount + "";
						}
						if ( !NameCheck.M(EntryTitle) ) {
							EntryTitle += ",";
							KeyPredicate.cw(",");
						}
						EntryTitle += keyValue;
						string keyType;
						keyType = this.GetFieldTypeName(keyName.ToLower());
						// Column names are written only for composite keys; a single key appears
						// bare.
						if ( keyCount > 1 ) {
							KeyPredicate.cw(keyName).cw("=");
						}
						// An empty type counts as string, and such values are quoted.
						// GetFieldTypeName returns "" for unmapped names, so unmapped keys are
						// quoted too.
						if ( NameCheck.M(keyType) || keyType.ToLower().Equals("string") ) {
							KeyPredicate.cw("'" + NameCheck.u(keyValue) + "'");
						} else {
							KeyPredicate.cw(keyValue);
						}
					}
				}
			} else {
				// With no key columns the position counter is the key, giving "(1)", "(2)" and so
				// on.
				EntryTitle = EntryCount + "";
				KeyPredicate.cw(EntryTitle);
			}
			KeyPredicate.cw(")");
		}

		protected internal string ResolveFieldType(string name) {
			string edmType;
			edmType = ResolveEdmType(name,null);
			return edmType;
		}

		/// <summary>
		/// Matches type names case-insensitively, and each branch picks one constant of a pair
		/// depending on whether bkj reaches ODataWriterBase.bkd. Null, "string", "" and unknown
		/// names all end in the D/k pair. "date" maps to M only at or above bkd; below it, "date"
		/// shares the datetime pair.
		/// </summary>
		protected internal string ResolveEdmType(string name, string type) {
			string edmType;
			if ( type == null ) {
				type = GetFieldTypeName(name);
			}
			if ( type == null || type.ToLower().Equals("string") ) {
				edmType = (bkj >= ODataWriterBase.bkd ? ODataWriterBase.D : ODataWriterBase.k);
			} else {
				type = type.ToLower();
				if ( bkj >= ODataWriterBase.bkd && type.Equals("date") ) {
					edmType = ODataWriterBase.M;
				}
				else if ( type.Equals("datetime") || type.Equals("date") ) {
					edmType = (bkj >= ODataWriterBase.bkd ? ODataWriterBase.S : ODataWriterBase.L);
				}
				else if ( type.Equals("int") || type.Equals("integer") ) {
					edmType = (bkj >= ODataWriterBase.bkd ? ODataWriterBase.N : ODataWriterBase.G);
				}
				else if ( type.Equals("bool") || type.Equals("boolean") ) {
					edmType = (bkj >= ODataWriterBase.bkd ? ODataWriterBase.R : ODataWriterBase.A);
				}
				else if ( type.Equals("double") ) {
					edmType = (bkj >= ODataWriterBase.bkd ? ODataWriterBase.bke : ODataWriterBase.b);
				}
				else if ( type.Equals("decimal") ) {
					edmType = (bkj >= ODataWriterBase.bkd ? ODataWriterBase.bkf : ODataWriterBase.P);
				}
				else if ( type.Equals("binary") || type.Equals("base64binary") || type.Equals("hexbinary") ) {
					edmType = (bkj >= ODataWriterBase.bkd ? ODataWriterBase.v : ODataWriterBase.w);
				}
				else if ( type.Equals("guid") ) {
					edmType = (bkj >= ODataWriterBase.bkd ? ODataWriterBase.bkg : ODataWriterBase.X);
				}
				else {
					edmType = (bkj >= ODataWriterBase.bkd ? ODataWriterBase.D : ODataWriterBase.k);
				}
			}
			return edmType;
		}

		 /// <summary>
		 /// IsStatusWritten ensures the status is applied just once, before the first base flush.
		 /// </summary>
		 protected internal override void Flush(ExecutionContext context) {
			if ( !IsStatusWritten ) {
				ApplyInitialStatusCode(context);
				IsStatusWritten = true;
			}
			base.Flush(context);
		}

		protected internal void ApplyInitialStatusCode(ExecutionContext context) {
			ApplyStatusCode(context,false);
		}

		/// <summary>
		/// On error, sets 400 unless RequestContext.q() gives a config whose O().L() is already at
		/// least 400. Otherwise the choice runs as follows. A POST without a query keyword, or an
		/// "insert" keyword, gets 201 and a Location header. PUT, PATCH and MERGE get a code only
		/// when bkj equals bkd. DELETE gets 204. Nothing is set when context.K("") returns null.
		/// </summary>
		protected internal virtual void ApplyStatusCode(ExecutionContext context, bool isError) {
			IConfigSection config;
			if ( isError ) {
				config = RequestContext.q();
				if ( config == null || config.O().L() < 400 ) {
					context.K("_response").yx("statuscode", "400");
				}
				return;
			}
			if ( (ExpressionUtil.qO(httpMethod, "post") && ExpressionUtil.qV(RequestOptions.d("query:keyword"))) || ExpressionUtil.qO(RequestOptions.d("query:keyword"),"insert") ) {
				if ( context.K("") != null ) {
					// The Location header joins BaseUri, ResourceName and the last key predicate,
					// and is set only when that predicate has content.
					if ( KeyPredicate != null && KeyPredicate.b() > 0 ) {
						context.K("").yx("Location", BaseUri + ResourceName + KeyPredicate);
					}
					context.K("_response").yx("statuscode", "201");
				}
			} else {
				if ( ExpressionUtil.qO(httpMethod, "put") || ExpressionUtil.qO(httpMethod, "patch") || ExpressionUtil.qO(httpMethod, "merge") ) {
					if ( context.K("") != null ) {
						if ( bkj == ODataWriterBase.bkd ) {
							// Sets 200 when base.K.b() is positive, otherwise 204.
							if ( base.K != null && base.K.b() > 0 ) {
								context.K("_response").yx("statuscode", "200");
							} else {
								context.K("_response").yx("statuscode", "204");
							}
						}
					}
				} else {
					if ( ExpressionUtil.qO(httpMethod, "delete") ) {
						if ( context.K("") != null ) {
							context.K("_response").yx("statuscode", "204");
						}
					}
				}
			}
		}

		/// <summary>
		/// Any exception while setting the status is swallowed, so base completion still runs.
		/// Setting IsFeedFormat afterwards makes a later WriteEnd skip BeginFeed and the feed
		/// footer.
		/// </summary>
		protected internal override void CompleteWithStatus(ExecutionContext context, LogException error) {
			try {
				if ( !IsStatusWritten ) {
					ApplyStatusCode(context,true);
					IsStatusWritten = true;
				}
			}
			catch (Exception) {
			}
			base.CompleteWithStatus(context, error);
			IsFeedFormat = true;
		}

		/// <summary>
		/// Writes the XML declaration, the feed element with its namespaces, the title, id and
		/// updated elements, and the self link. Updated uses atom:updated when given, otherwise
		/// NameCheck.h(). A base.j line is added when base.j exists. Any count element is written
		/// last.
		/// </summary>
		protected internal virtual void WriteFeedHeader(ExecutionContext context, CallParams record) {
			base.K.cw("<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n");
			base.K.cw("<feed xmlns=\"http://www.w3.org/2005/Atom\" ");
			base.K.cw("xml:base=\"" + NameCheck.u(this.BaseUri) + "\" ");
			base.K.cw("xmlns:m=\"" + h() + "\" ");
			base.K.cw("xmlns:info=\"http://www.melmetro.com/ns?MirorelOps/v2/\" ");
			base.K.cw("xmlns:d=\"").cw(J()).cw("\"");
			base.K.cw(">\n");
			base.K.cw(ODataWriterBase.E).cw("<title type=\"text\">");
			base.K.cw(NameCheck.u(this.ResourceName));
			base.K.cw("</title>\n");
			base.K.cw(ODataWriterBase.E).cw("<id>").cw(NameCheck.u(this.BaseUri)).cw(NameCheck.u(this.ResourceName)).cw("/").cw("</id>\n");
			base.K.cw(ODataWriterBase.E).cw("<updated>");
			if ( this.RequestOptions.yv("atom:updated", true) == null ) {
				base.K.cw(NameCheck.h());
			} else {
				base.K.cw(NameCheck.u(this.RequestOptions.yv("atom:updated", true)));
			}
			base.K.cw("</updated>\n");
			if ( base.j != null ) {
				base.K.cw(ODataWriterBase.E).cw(base.j.i()).cw("\n");
			}
			base.K.cw(ODataWriterBase.E).cw("<link rel=\"self\" title=\"" + NameCheck.u(this.ResourceName) + "\" "+
				"href=\"" + NameCheck.u(this.ResourceName) + "\" />\n");
			string countElement;
			countElement = "";
			string returnCount;
			returnCount = this.RequestOptions.yv("odata:return_count", true);
			// Below bkd a count is written only for inlinecount "allpages"; at or above bkd it
			// depends on odata:count. In both cases the value comes from odata:return_count,
			// defaulting to "0".
			if ( bkj < ODataWriterBase.bkd ) {
				string inlineCount;
				inlineCount = this.RequestOptions.yv("odata:inlinecount", true);
				if ( ExpressionUtil.qO(inlineCount,"allpages") ) {
					countElement = "<m:count>" + (returnCount == null ? "0" : returnCount) + "</m:count>";
				}
			} else {
				if ( ExpressionUtil.qn(this.RequestOptions.yv("odata:count", true), false) ) {
					countElement = "<m:count>" + (returnCount == null ? "0" : returnCount) + "</m:count>";
				}
			}
			if ( !ExpressionUtil.qV(countElement) ) {
				base.K.cw(ODataWriterBase.E + countElement);
			}
		}

		/// <summary>
		/// EntryCount rises before building so that the fallback keys start at 1.
		/// </summary>
		protected internal virtual void WriteEntry(ExecutionContext context, CallParams record) {
			EntryCount++;
			if ( IsFeedFormat ) {
				// In single-entry mode a second record sets bkm and throws, and the first entry
				// stays buffered in singleEntryXml.
				if ( hasSingleEntry ) {
					bkm = true;
					throw new LogException("mirorel:dataservices", "Multiple entries found for key-based query.");
				}
				singleEntryXml = "<?xml version=\"1.0\" encoding=\"utf-8\" standalone=\"yes\"?>";
				singleEntryXml += BuildEntry(context, record);
				hasSingleEntry = true;
			} else {
				base.K.cw(BuildEntry(context, record));
				EntriesSinceFlush++;
				// The check runs after the increment, so a flush happens at the 151st entry and
				// the counter restarts at zero.
				if ( EntriesSinceFlush > 150 ) {
					Flush(context);
					EntriesSinceFlush = 0;
				}
			}
		}

		protected internal virtual void WriteFeedFooter(ExecutionContext context) {
			string nextLink;
			if ( !IsFeedFormat ) {
				nextLink = GetNextPageLink(context);
				if ( nextLink != null ) {
					// Ampersands in the next link are escaped to &amp; because the link sits
					// inside an XML attribute.
					base.K.cw("<link rel=\"next\" href=\"").cw(nextLink.Replace("&", "&amp;")).cw("\" />\n");
				}
				base.K.cw("</feed>\n");
				Flush(context);
			} else {
				if ( hasSingleEntry ) {
					base.K.cw(singleEntryXml);
					Flush(context);
				}
			}
		}

		/// <summary>
		/// Token paging returns a $skiptoken link, or null when the token is empty. Otherwise a
		/// $skip link is produced only when a server page size is set and the page came back full.
		/// For example, page size 50, skip 100 and count 50 give $skip=150, while a count of 30
		/// returns null.
		/// </summary>
		protected internal string GetNextPageLink(ExecutionContext context) {
			string skipToken;
			if ( ExpressionUtil.qn(context.e().yv("prov:usepagingtoken", true), false) ) {
				skipToken = context.e().yv("prov:skiptoken", true);
				if ( ExpressionUtil.qV(skipToken) ) {
					return null;
				}
				return BuildPageLink("$skiptoken", skipToken);
			} else {
				int pageSize;
				pageSize = ExpressionUtil.qq(context.e().yv("odata:serverpagingsize", true), 0);
				if ( pageSize > 0 ) {
					int skip;
					int count;
					skip = ExpressionUtil.qq(context.e().yv("odata:skip", true), 0);
					count = ExpressionUtil.qq(context.e().yv("prov:count", true), 0);
					if ( count >= pageSize ) {
						return BuildPageLink("$skip", (skip + count) + "");
					}
				}
			}
			return null;
		}

		/// <summary>
		/// An empty or unmapped name yields an empty mapping rather than null, so callers can read
		/// its fields directly.
		/// </summary>
		protected internal AtomFeedWriter.FieldMapping GetFieldMapping(string name) {
			AtomFeedWriter.FieldMapping mapping;
			if ( NameCheck.M(name) || !FieldMappings.ContainsKey(name) ) {
				mapping = new AtomFeedWriter.FieldMapping("", "");
			} else {
				mapping = (AtomFeedWriter.FieldMapping)FieldMappings.q(name);
			}
			return mapping;
		}

		protected internal string GetExposedName(string name) {
			AtomFeedWriter.FieldMapping mapping;
			string exposedName;
			if ( NameCheck.M(name) || !FieldMappings.ContainsKey(name) ) {
				exposedName = "";
			} else {
				mapping = (AtomFeedWriter.FieldMapping)FieldMappings.q(name);
				exposedName = mapping.ExposedName;
			}
			return exposedName;
		}

		/// <summary>
		/// Returns "" when unmapped, which ResolveEdmType and WriteKeyPredicate treat as string.
		/// </summary>
		protected internal string GetFieldTypeName(string name) {
			AtomFeedWriter.FieldMapping mapping;
			string typeName;
			if ( NameCheck.M(name) || !FieldMappings.ContainsKey(name) ) {
				typeName = "";
			} else {
				mapping = (AtomFeedWriter.FieldMapping)FieldMappings.q(name);
				typeName = mapping.TypeName;
			}
			return typeName;
		}

		/// <summary>
		/// bkl is set before the header is written, so a failed header still counts as started and
		/// is not retried. A LogException is passed to tG.
		/// </summary>
		private void BeginFeed(ExecutionContext context, CallParams record) {
			bkl = true;
			try {
				WriteFeedHeader(context,record);
			}
			catch (LogException ex) {
				tG(context,ex);
			}
		}

		/// <summary>
		/// An existing occurrence of the parameter found after position 0 in the base URL is cut
		/// out before the new name=value is appended. "?" is used when the URL has no query yet.
		/// </summary>
		private string BuildPageLink(string name, string value) {
			CharBuffer link = new CharBuffer();
			string url;
			url = NameCheck.u(this.BaseUri) + NameCheck.u(this.ResourceName);
			int start;
			start = url.IndexOf(name);
			if ( start > 0 ) {
				int end;
				end = url.IndexOf("&;",start + 1);
				link.cw(StringUtil2.i(url,0,start - 1));
				if ( end > start ) {
					link.cw(StringUtil2.b(url,end));
				}
			} else {
				link.cw(url);
			}
			if ( link.ToString().IndexOf('?') > -1 ) {
				link.cw("&;");
			} else {
				link.cw("?");
			}
			link.cw(name).cw("=").cw(value);
			string result;
			result = link.ToString();
			return result;
		}

		 /// <summary>
		 /// Writes the key predicate first, because the title, id, edit link and relationship hrefs
		 /// below all read KeyPredicate and EntryTitle.
		 /// </summary>
		 private string BuildEntry(ExecutionContext context, CallParams record) {
			entryBuffer.l(0);
			WriteKeyPredicate(record);
			bool hasKey;
			if ( IsFeedFormat ) {
				entryBuffer.cw(ODataWriterBase.E + "<entry");
				entryBuffer.cw(namespaceAttributes.ToString());
				entryBuffer.cw(">\n");
			} else {
				entryBuffer.cw(ODataWriterBase.E + "<entry>\n");
			}
			entryBuffer.cw(ODataWriterBase.y + "<title>").cw(ExpressionUtil.hq(EntryTitle)).cw("</title>\n");
			entryBuffer.cw(ODataWriterBase.y + "<id>").cw(NameCheck.u(BaseUri) + NameCheck.u(ResourceName) + KeyPredicate.ToString()).cw("</id>\n");
			if ( F != null && F.Length > 0 ) {
				entryBuffer.cw(ODataWriterBase.y + "<category term=\"" + this.F + "." + NameCheck.u(ResourceName) + "\" scheme=\"" + u() + "\"/>\n");
			}
			hasKey = false;
			int index;
			// Stops at the first key column whose name and record value are both non-empty; only
			// then is an edit link written.
			for (index = 0;(index < keyColumns.V() && !(hasKey = !NameCheck.M(keyColumns.n(index)) && !NameCheck.M(record.d(keyColumns.n(index)))));index++) {
			}
			if ( hasKey ) {
				entryBuffer.cw(ODataWriterBase.y + "<link rel=\"edit\" title=\"" + NameCheck.u(ResourceName) + "\" "+
					"href=\"" + NameCheck.u(this.ResourceName) + KeyPredicate + "\"/>\n");
			}
			CallParams options;
			options = context.e();
			// Relationships are read with 1-based indexes. Each one gets a related link that wraps
			// an inline feed of its expanded rows.
			for (index = 1;index <= record.o("relationship:name");index++) {
				string relationName;
				string relationKey;
				string relationTable;
				string relationType;
				relationName = record.T("relationship:name",index);
				relationKey = ExpressionUtil.qt(relationName);
				relationTable = record.T("relationship:table",index);
				relationType = record.T("relationship:type",index);
				entryBuffer.cw(ODataWriterBase.y + "<link rel=\"http://schemas.microsoft.com/ado/2007/08/dataservices/related/" + NameCheck.u(relationName) + "\" type=\"application/atom+xml;type=feed\" "+
					"title=\"" + NameCheck.u(relationName) + "\" href=\"" + NameCheck.u(ResourceName) + KeyPredicate + "/" + NameCheck.u(relationName) + "\">\n");
				ItemList2<string> expandFields;
				// Null when expand_select did not name this relation; in that case every field
				// listed for it in the options is written.
				expandFields = (ItemList2<string>)ExpandedProperties.q(relationKey);
				CharBuffer feedHeader = new CharBuffer();
				CharBuffer feedEntries = new CharBuffer();
				bool isEmpty;
				isEmpty = true;
				feedHeader.cw(ODataWriterBase.T).cw("<inline>\n");
				feedHeader.cw(ODataWriterBase.bkh).cw("<feed>\n");
				feedHeader.cw(ODataWriterBase.c).cw("<id>").cw(NameCheck.u(BaseUri) + NameCheck.u(ResourceName) + KeyPredicate.ToString()).cw("/" + NameCheck.u(relationName)).cw("</id>\n");
				feedHeader.cw(ODataWriterBase.c).cw("<title>").cw(NameCheck.u(relationName)).cw("</title>\n");
				feedHeader.cw(ODataWriterBase.c).cw("<updated>");
				if ( this.RequestOptions.yv("atom:updated", true) == null ) {
					feedHeader.cw(NameCheck.h());
				} else {
					feedHeader.cw(NameCheck.u(this.RequestOptions.yv("atom:updated", true)));
				}
				feedHeader.cw("</updated>\n");
				feedHeader.cw(ODataWriterBase.c).cw("<link rel=\"self\" ");
				feedHeader.cw("title=\"" + NameCheck.u(relationName) + "\" href=\"" + NameCheck.u(ResourceName) + KeyPredicate + "/" + NameCheck.u(relationTable) + "\"/>\n");
				NodeList fields;
				fields = options.n(relationKey + ":*");
				if ( fields.g() > 0 ) {
					int count;
					// The row count comes from the record's "_count" value. When
					// ExpressionUtil.qE(relationType) is 1, exactly one row is written.
					count = ExpressionUtil.qq(record.d(relationKey + "_count"),0);
					if ( ExpressionUtil.qE(relationType) == 1 ) {
						count = 1;
					}
					int row;
					for (row = 0;row < count;row++) {
						string relatedKey;
						// Related keys are read at row + 1, but field values below use the 0-based
						// row in their "_row" suffix.
						relatedKey = record.T(relationKey + "_key",row + 1);
						string predicate;
						predicate = "";
						if ( !ExpressionUtil.qV(relatedKey) ) {
							predicate = NameCheck.u(relatedKey);
							// Related keys whose "_key_type" is "string" are quoted inside the
							// parentheses; an empty key leaves the predicate empty.
							if ( ExpressionUtil.qD(record.T(relationKey + "_key_type",row + 1), "string") ) {
								predicate = "'" + predicate + "'";
							}
							predicate = "(" + predicate + ")";
						}
						feedEntries.cw(ODataWriterBase.c).cw("<entry>\n");
						feedEntries.cw(ODataWriterBase.c + ODataWriterBase.E).cw("<id>").cw(NameCheck.u(BaseUri) + NameCheck.u(relationName) + predicate).cw("</id>\n");
						feedEntries.cw(ODataWriterBase.c + ODataWriterBase.E).cw("<title type=\"text\">").cw(relatedKey == null ? relatedKey : NameCheck.u(relatedKey)).cw("</title>\n");
						feedEntries.cw(ODataWriterBase.c + ODataWriterBase.E).cw("<updated>");
						if ( this.RequestOptions.yv("atom:updated", true) == null ) {
							feedEntries.cw(NameCheck.h());
						} else {
							feedEntries.cw(NameCheck.u(this.RequestOptions.yv("atom:updated", true)));
						}
						feedEntries.cw("</updated>\n");
						feedEntries.cw(ODataWriterBase.c + ODataWriterBase.E).cw("<link rel=\"edit\" title=\"" + NameCheck.u(relationName) + "\" href=\"" + NameCheck.u(relationTable) + predicate + "\"/>\n");
						feedEntries.cw(ODataWriterBase.c + ODataWriterBase.E + "<link rel=\"http://schemas.microsoft.com/ado/2007/08/dataservices/related/" + NameCheck.u(ResourceName) + "\" type=\"application/atom+xml;type=entry\" "+
							"title=\"" + NameCheck.u(ResourceName) + "\" href=\"" + NameCheck.u(relationTable) + predicate + "/" + NameCheck.u(ResourceName) + "\"/>\n");
						// Adds a link to every other relationship of the parent record, skipping
						// the one being expanded.
						for (int other = 1;other <= record.o("relationship:name");other++) {
							string otherName;
							string otherTable;
							otherName = record.T("relationship:name",other);
							otherTable = record.T("relationship:table",other);
							if ( !ExpressionUtil.qD(otherName,relationKey) ) {
								feedEntries.cw(ODataWriterBase.c + ODataWriterBase.E + "<link rel=\"http://schemas.microsoft.com/ado/2007/08/dataservices/related/" + NameCheck.u(otherTable) + "\" type=\"application/atom+xml;type=entry\" "+
									"title=\"" + NameCheck.u(ResourceName) + "\" href=\"" + NameCheck.u(relationTable) + predicate + "/" + NameCheck.u(otherTable) + "\"/>\n");
							}
						}
						if ( F != null && F.Length > 0 ) {
							feedEntries.cw(ODataWriterBase.c + ODataWriterBase.E).cw("<category term=\"" + this.F + "." + NameCheck.u(relationName) + "\" scheme=\"" + u() + "\"/>\n");
						}
						feedEntries.cw(ODataWriterBase.c + ODataWriterBase.E).cw("<content type=\"application/xml\">\n");
						feedEntries.cw(ODataWriterBase.c + ODataWriterBase.y).cw("<m:properties>\n");
						for (int field = 0;field < fields.g();field++) {
							string fieldKey;
							string propertyName;
							string propertyValue;
							string columnName;
							string edmType;
							fieldKey = fields.g(field).ToString();
							if ( expandFields != null && !expandFields.Contains(fieldKey) ) {
								continue;
							}
							if ( !fieldKey.StartsWith(relationKey + ":") ) {
								continue;
							}
							propertyName = options.d(fieldKey);
							propertyValue = record.d(fieldKey + "_" + row);
							columnName = StringUtil2.b(fieldKey,relationKey.Length + (":").Length);
							edmType = options.d(relationKey + "_" + columnName + "_type");
							edmType = ResolveEdmType(columnName,edmType);
							feedEntries.cw(ODataWriterBase.c + ODataWriterBase.T).cw("<d:").cw(propertyName);
							if ( !NameCheck.M(edmType) ) {
								// An empty value for any non-string type becomes null, so it is
								// written with m:null instead of an empty element.
								if ( "".Equals(propertyValue) && !edmType.Equals(bkj >= ODataWriterBase.bkd ? ODataWriterBase.D : ODataWriterBase.k) )
								{
									propertyValue = null;
								}
								feedEntries.cw(" m:type=\"").cw(edmType).cw("\"");
								if ( propertyValue == null ) {
									feedEntries.cw(" m:null=\"true\"");
								} else {
									propertyValue = FormatValue(propertyValue, edmType, bkj, l());
								}
							}
							if ( propertyValue == null ) {
								feedEntries.cw("/>\n");
							} else {
								// isEmpty turns false only when some non-null value is written. If
								// all values are null, the buffered rows are dropped and only the
								// header or an empty inline is kept.
								if ( isEmpty ) {
									isEmpty = false;
								}
								feedEntries.cw(">").cw(NameCheck.u(propertyValue)).cw("</d:").cw(propertyName).cw(">\n");
							}
						}
						feedEntries.cw(ODataWriterBase.c + ODataWriterBase.y).cw("</m:properties>\n");
						feedEntries.cw(ODataWriterBase.c + ODataWriterBase.E).cw("</content>\n");
						feedEntries.cw(ODataWriterBase.c).cw("</entry>\n");
					}
				}
				feedEntries.cw(ODataWriterBase.bkh).cw("</feed>\n");
				feedEntries.cw(ODataWriterBase.T).cw("</inline>\n");
				if ( isEmpty ) {
					// When qE(relationType) is 1 and nothing was written, the expansion becomes an
					// empty inline element; otherwise it becomes a closed empty feed.
					if ( ExpressionUtil.qE(relationType) == 1 ) {
						entryBuffer.cw(ODataWriterBase.T).cw("<inline/>\n");
					} else {
						entryBuffer.cw(feedHeader).cw("</feed>\n");
						entryBuffer.cw(ODataWriterBase.T).cw("</inline>\n");
					}
				} else {
					entryBuffer.cw(feedHeader).cw(feedEntries);
				}
				entryBuffer.cw(ODataWriterBase.y).cw("</link>\n");
			}
			entryBuffer.cw(ODataWriterBase.y).cw("<content type=\"application/xml\">\n");
			entryBuffer.cw(ODataWriterBase.T).cw("<m:properties>\n");
			PIN names;
			// Dynamic mode lists the record's own names. Otherwise the loop walks the
			// FieldMappings keys, which are lower-cased column names.
			if ( UseDynamicSchema ) {
				names = record.n((string)null).Y();
			} else {
				names = FieldMappings.o();
			}
			while ( names.cm() ) {
				string name;
				name = (string)names.OZ();
				// "*" selects everything; otherwise a field is kept only if its lower-cased
				// exposed name was selected. Names without a mapping have an exposed name of ""
				// and so drop out.
				if ( SelectedFields.M() > 0 ) {
					string exposedName;
					exposedName = GetExposedName(name).ToLower();
					if ( SelectedFields.ContainsKey("*") ) {
						WriteProperty(record, name);
						entryBuffer.cw("\n");
						continue;
					} else if ( SelectedFields.ContainsKey(exposedName) ) {
						WriteProperty(record, name);
						entryBuffer.cw("\n");
						continue;
					} else {
						continue;
					}
				} else {
					WriteProperty(record, name);
					entryBuffer.cw("\n");
				}
			}
			entryBuffer.cw(ODataWriterBase.T).cw("</m:properties>\n");
			entryBuffer.cw(ODataWriterBase.y).cw("</content>\n");
			entryBuffer.cw(ODataWriterBase.E).cw("</entry>\n");
			string entry;
			entry = entryBuffer.ToString();
			return entry;
		}

		/// <summary>
		/// Reads the value by column name first, then by exposed name. Outside dynamic mode the
		/// element is named after the exposed name.
		/// </summary>
		private void WriteProperty(CallParams record, string name) {
			string value;
			value = record.d(name);
			if ( value == null ) {
				value = record.d(GetExposedName(name));
			}
			string edmType;
			edmType = ResolveFieldType(name);
			if ( !UseDynamicSchema ) {
				name = GetExposedName(name);
			}
			entryBuffer.cw(ODataWriterBase.bkh).cw("<d:").cw(name);
			if ( !NameCheck.M(edmType) ) {
				if ( "".Equals(value) && !edmType.Equals(bkj >= ODataWriterBase.bkd ? ODataWriterBase.D : ODataWriterBase.k) ) {
					value = null;
				}
				entryBuffer.cw(" m:type=\"").cw(edmType).cw("\"");
				if ( value == null ) {
					entryBuffer.cw(" m:null=\"true\"");
				} else {
					value = FormatValue(value, edmType, bkj, l());
				}
			}
			if ( value == null ) {
				entryBuffer.cw("/>");
			} else {
				entryBuffer.cw(">").cw(NameCheck.u(value)).cw("</d:").cw(name).cw(">");
			}
		}

		/// <summary>
		/// Reads bkj as the version. Dates are parsed with the invariant culture and formatted as
		/// yyyy-MM-dd for M, or with dateFormat for the datetime constant. Booleans become "true"
		/// or "false". All other values pass through unchanged.
		/// </summary>
		public static string FormatValue(string value, string edmType, double version, string dateFormat) {
			DateTimeValue date;
			string result;
			if ( edmType.Equals(version >= ODataWriterBase.bkd ? ODataWriterBase.S : ODataWriterBase.L) || edmType.Equals(ODataWriterBase.M) ) {
				date = DateTimeValue.l(value, false, System.Globalization.CultureInfo.InvariantCulture);
				value = date.u(edmType.Equals(ODataWriterBase.M) ? "yyyy-MM-dd" : dateFormat);
			} else {
				if ( edmType.Equals(version >= ODataWriterBase.bkd ? ODataWriterBase.R : ODataWriterBase.A) ) {
					value = (ExpressionUtil.qn(value, false) ? "true" : "false");
				}
			}
			result = value;
			return result;
		}

		/// <summary>
		/// Set once the single-entry document has been built; a second record then throws.
		/// </summary>
		private bool hasSingleEntry = false;
		protected internal CallParams RequestOptions = null;
		private string singleEntryXml = "";
		protected internal string BaseUri = "";
		protected internal string ResourceName = "";
		protected internal bool IsFeedFormat = false;
		private string httpMethod = null;
		/// <summary>
		/// Keys are lower-cased exposed names; a "*" key selects all properties.
		/// </summary>
		protected internal OrderedMap SelectedFields = new OrderedMap();
		protected internal OrderedMap ExpandedProperties = new OrderedMap();
		/// <summary>
		/// Reused for every entry, so BuildEntry must return its text before the next entry is
		/// built.
		/// </summary>
		private CharBuffer entryBuffer = new CharBuffer();
		private CharBuffer namespaceAttributes = new CharBuffer();
		protected internal CharBuffer KeyPredicate = new CharBuffer();
		internal string EntryTitle = "";
		/// <summary>
		/// Maps lower-cased column names to FieldMapping. In schema mode its key order also sets
		/// the property order.
		/// </summary>
		protected internal OrderedMap FieldMappings = new OrderedMap();
		private ItemList2<string> keyColumns = new ItemList2<string>();
		protected internal int EntriesSinceFlush = 0;
		protected internal int EntryCount = 0;
		/// <summary>
		/// -1 means no limit was given; only 0 suppresses entries.
		/// </summary>
		protected internal int Top = -1;
		protected internal bool IsStatusWritten = false;
		protected internal bool UseDynamicSchema = false;

		public AtomFeedWriter()
		{
		}

		/// <summary>
		/// Pairs the name written as the element tag with the declared type name that
		/// ResolveEdmType maps.
		/// </summary>
		protected internal sealed class FieldMapping
		{
			public string ExposedName;
			public string TypeName;

			public FieldMapping(string exposedName, string typeName)
			{
				ExposedName = exposedName;
				TypeName = typeName;
			}
		}
	}
}
