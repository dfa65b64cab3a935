/*
 * Builds a tree of JsonNode objects from slash-separated paths and renders it as JSON text.
 * AddXPath walks each path segment down from the list of roots, reusing a child when its name
 * matches and creating one otherwise, and hands indexed segments to AddIndexedPath, which pads
 * arrays with null entries up to the requested position. When JSON text is given as a value and
 * treatAsArray is set, AddJsonValue walks the parsed value and feeds each leaf back through
 * AddXPath with a longer path. The field current carries the position between these helpers during
 * one call and is cleared afterwards, so one call affects the next only through the nodes it
 * leaves behind.
 */
using System;
using System.Collections.Generic;

namespace Licensing {
  /// <summary>
  /// This class is used to construct a JSON document. The element data is added
  /// using XPaths and a document can have multiple root elements.
  /// </summary>
  internal class JsonNodeBuilder {
    /// <summary>
    /// Top-level nodes in insertion order. The first segment of a path is matched against their
    /// names, and ToString writes them one after another.
    /// </summary>
    private NodeList roots;

    /// <summary>
    /// Node reached so far while one path is applied. AddXPath and AddIndexedPath both move it, and
    /// it is null between calls, so the next path starts again at the roots.
    /// </summary>
    private JsonNode current;

    protected internal bool useRowPaths = false;

    protected internal bool prettyPrint = true;

    /// <summary>
    /// When true, AddXPath parses a value whose trimmed text starts with '[' or '{', but only for
    /// calls made with the default value type.
    /// </summary>
    protected internal bool treatAsArray = false;

    /// <summary>
    /// When true, a JSON value first clears what already sits under its path. A plain value aimed
    /// at a node that already has children then replaces those children instead of being dropped.
    /// </summary>
    protected internal bool allowNulls = false;

    private CharBuffer output = new CharBuffer();

    private String text = "";

    protected internal CharBuffer sharedBuffer = new CharBuffer (1024);

    protected internal ItemList2<int> pendingIndices = new ItemList2<int>();

    ///
    /// @Constructor
    ///
    public JsonNodeBuilder() {
      this.roots = new NodeList();
    }

    /// <summary>
    /// used to set whether or not Pretty print is enabled.
    ///
    /// </summary>
    public void SetPrettyPrint(bool enabled)
    {
      this.prettyPrint = enabled;
    }

    /// <summary>
    /// Used to set whether Row elements in a path are turned into array indexes.
    /// </summary>
    public void SetRowPaths(bool enabled)
    {
      this.useRowPaths = enabled;
    }

    /// <summary>
    /// Uses the default value type, which is the only type that lets a JSON-looking value be
    /// expanded when treatAsArray is set.
    /// </summary>
    public void AddPath(string path, string value)
    {
      this.AddXPath(path, value, JsonNodeBase<JsonNode>.DefaultValueType);
    }

    /// <summary>
    /// This method adds an element to the JSON document.  An XPath must be used to specify where
    /// to add the element.  If element is value, then an array is automatically added.
    ///
    /// For Example:
    ///   Element1/Element2
    ///     Creates Element1: { "Element2": ... }
    ///
    ///   Element1/Element2[0]  or Element1/Element2'[]'
    ///     Creates Element1: { "Element2" :  [ ... ]} where the array is auto-generated.
    ///
    ///   Element1/Element2[0]/Element3[[]]
    ///     Creates Element1: { "Element2" :  [ { "Element3": []} ]}
    ///
    ///   Element1/Element2[1]
    ///     Creates Element1: { "Element2" :  [{ null }, {...}]}
    ///
    ///   Element1/Element2[1] ON SUBSEQUENT METHOD CALL...
    ///     Element1: { "Element2" :  [{...}, {...}...]}
    /// </summary>
    public void AddXPath(string path, string value, int valueType) {
      try {
        // IF COMPLEX JSON ensures that element is in the proper format
        bool isComplex = this.treatAsArray && valueType == JsonNodeBase<JsonNode>.DefaultValueType;

        bool flag;
        if (isComplex) {
          // An empty or all-blank value is not treated as JSON and falls through to the plain-value
          // handling below.
          flag = value.Trim().Length > 0 && (value.Trim()[0] == '[' || value.Trim()[0] == '{');
          if (flag) {
            flag = this.allowNulls;
            if (flag) {
              // Clearing first makes the new JSON replace the old children instead of merging into
              // them by index.
              this.RemovePath(path);
            }
            // The literal "[]" is not parsed. It continues below and is stored as the trimmed text
            // of a plain element, so an empty array value still produces a node.
            flag = !value.Trim().Equals("[]");
            if (flag) {
              // Parse the JSON value and add each of its elements
              JsonWriter reader = new JsonWriter();
              reader.Q("StringProcessingOptions=1");
              reader.w(value);
              reader.q();
              // "$" is the reader's root position. AddJsonValue extends both it and the target
              // path in step as it descends.
              this.AddJsonValue(reader, "$", path);
              return;
            }
          }
        }

        // Validate XPath
        path = PathNormalizer.g(path);

        // Cleanup RSB
        flag = this.useRowPaths;
        if (flag) {
          // The '/Row[' form is rewritten before the bare '/Row' form. In the other order, an
          // indexed Row segment would also match the bare pattern and pick up an extra index.
          path = ExpressionUtil.jc(path, "/Row[", "[");
          path = ExpressionUtil.jc(path, "/Row", "[0]");
        }

        // Split path
        string[] parts = ExpressionUtil.f(path, false, '/', true);
        for (int i = 0; i < parts.Length; i++) {
          String part = parts[i];
          flag = part.Equals("");
          if (flag) {
            continue;
          }
          // Escape forward slashes.
          flag = part.IndexOf('/') >= 0;
          if (flag) {
            part = part.Replace("/", "\\/");
          }

          bool isLast = i == parts.Length - 1;
          string name = this.GetBaseName(part);

          int[] indexes = new int[1] { -1 };

          // '[' must come after at least one character, so a segment that starts with '[' keeps
          // index -1 and is handled by name only.
          flag = part.IndexOf('[') > 0;
          if (flag) {
            indexes = this.ParseIndexes(part);
          }

          // Any index makes an array, the final unindexed segment is a plain element, and every
          // other segment is an object that holds the next one.
          int nodeKind = JsonNodeBase<JsonNode>.ObjectNodeType;
          flag = indexes[0] >= 0;
          if (flag) {
            nodeKind = JsonNodeBase<JsonNode>.ArrayNodeType;
          } else {
            flag = isLast;
            if (flag) {
              nodeKind = JsonNodeBase<JsonNode>.ElementNodeType;
            }
          }

          string nodeValue = "";
          flag = isLast;
          if (flag) {
            // JSON-looking values are stored trimmed, and any other value keeps its whitespace.
            // For example, " 5 " is stored as " 5 ", while " [1] " becomes "[1]".
            flag = ExpressionUtil.qV (value) || value.Trim().Length <= 0 || (value.Trim()[0] != '[' && value.Trim()[0] != '{');
            if (flag) {
              nodeValue = value;
            } else {
              nodeValue = value.Trim();
            }
          }

          // At the first segment the cursor is empty, so the name is looked up among the roots. A
          // new root is added only when no root has that name.
          flag = this.current == null;
          if (flag) {
            System.Collections.IEnumerator items = this.roots.GetEnumerator();
            try {
              while (items.MoveNext()) {
                Object item = items.Current;
                flag = ((JsonNode)item).GetName().Equals(name);
                if (flag) {
                  this.current = (JsonNode)item;
                  break;
                }
              }
            } finally {
              if (items is IDisposable) {
                ((IDisposable)items).Dispose();
              }
            }
            flag = this.current == null;
            if (flag) {
              this.current = new JsonNode(nodeKind, name, "");
              this.roots.Add(this.current);
            }
            flag = indexes[0] >= 0;
            if (flag) {
              // A root addressed with an index is switched to an array before AddIndexedPath runs,
              // so its existing content is not wrapped as item 0, as happens for nested nodes.
              this.current.SetNodeKind (JsonNodeBase<JsonNode>.ArrayNodeType);
              this.AddIndexedPath(indexes, isLast, nodeKind, nodeValue, valueType);
            } else {
              flag = isLast;
              if (flag) {
                // An existing root that already has children keeps them, and the value is dropped.
                flag = this.current.GetChildren().V() == 0;
                if (flag) {
                  this.current.SetNodeKind (nodeKind);
                  this.current.SetValue (nodeValue);
                }
              } else {
                this.current.SetNodeKind (JsonNodeBase<JsonNode>.ObjectNodeType);
              }
            }
          } else {
            bool found = false;
            int foundIndex = -1;
            // Only the first child with a matching name is used, so a repeated name in a path
            // always reaches the same child.
            for (int c = 0; !found && (c < this.current.GetChildren().V()); c++) {
              flag = !this.current.GetChild(c).GetName().Equals(name);
              if (!flag) {
                found = true;
                foundIndex = c;
              }
            }
            flag = found;
            if (!flag) {
              flag = nodeKind == JsonNodeBase<JsonNode>.ArrayNodeType;
              if (flag) {
                JsonNode node = new JsonNode(JsonNodeBase<JsonNode>.ArrayNodeType, name, "");
                this.current.AddChild(node);
                this.current = node;
                // AddIndexedPath leaves current on the addressed array item, so any following
                // segment is added inside that item.
                this.AddIndexedPath(indexes, isLast, nodeKind, nodeValue, valueType);
              } else {
                // The value and value type are applied only on the last segment. Intermediate
                // nodes start empty with the default type.
                JsonNode node = new JsonNode(nodeKind, name, isLast ? nodeValue : "", isLast ? valueType : JsonNodeBase<JsonNode>.DefaultValueType);
                this.current.AddChild(node);
                this.current = node;
              }
            } else {
              flag = indexes[0] >= 0;
              if (flag) {
                this.current = this.current.GetChild(foundIndex);
                this.AddIndexedPath(indexes, isLast, nodeKind, nodeValue, valueType);
              } else {
                this.current = this.current.GetChild(foundIndex);
                flag = isLast;
                if (flag) {
                  // Without allowNulls, a value for a node that already has children is discarded.
                  // With allowNulls, the children are cleared and the node becomes a plain element
                  // holding the value.
                  flag = this.current.GetChildren().V() == 0;
                  if (flag) {
                    this.current.SetNodeKind (nodeKind);
                    this.current.SetValue (nodeValue);
                  } else {
                    flag = this.allowNulls;
                    if (flag) {
                      this.current.ClearChildren();
                      this.current.SetNodeKind (nodeKind);
                      this.current.SetValue (nodeValue);
                    }
                  }
                }
              }
            }
          }
        }
        // Resetting here makes the next call start again at the roots.
        this.current = null;
      } catch (LogException ex) {
        // The cursor is cleared before rethrowing, so a failed path does not leave the next call
        // starting partway down the tree. Only LogException, such as the one ParseIndexes throws
        // for a bad index, is converted to ConversionException.
        this.current = null;
        throw new ConversionException("Error adding XPath: " + ex.GetFullMessage());
      }
    }


    /// <summary>
    /// This will clean up all the elements from the JSON document and return it to original state.
    /// </summary>
    public void Reset()
    {
      // Children are cleared root by root before the root list itself is emptied.
      for (int i = 0; i < this.roots.g(); i++)
        ((JsonNode)this.roots.g(i)).ClearChildren();
      this.roots.Clear();
      this.current = (JsonNode)null;
      this.text = (string)null;
      // The same call ToString makes on the buffer before writing into it.
      this.output.l (0);
    }

    // Clears the children of the element at the given path.
    private void RemovePath(string path){
        // The path is normalised, rewritten and split exactly as in AddXPath, so both methods
        // address the same node.
        path = PathNormalizer.g(path);
        // Cleanup RSB
        bool flag = this.useRowPaths;
        if (flag) {
          path = ExpressionUtil.jc(path, "/Row[", "[");
          path = ExpressionUtil.jc(path, "/Row", "[0]");
        }

        // Split path
        string[] parts = ExpressionUtil.f(path, false, '/', true);
        JsonNode node = (JsonNode)null;
        for (int i = 0; i < parts.Length; i++) {
          String part = parts[i];
          flag = part.Equals("");
          if (flag) {
            continue;
          }
          // Escape forward slashes.
          flag = part.IndexOf('/') >= 0;
          if (flag) {
            part = part.Replace("/", "\\/");
          }

          bool isLast = i == parts.Length - 1;
          string name = this.GetBaseName(part);

          int[] indexes = new int[1] { -1 };

          flag = part.IndexOf('[') > 0;
          if (flag) {
            indexes = this.ParseIndexes(part);
          }

          // At the first segment a root is looked up by name. A missing root, like a missing child
          // below, ends the walk with nothing cleared.
          flag = node == null;
          if (flag) {
            System.Collections.IEnumerator items = this.roots.GetEnumerator();
            try {
              while (items.MoveNext()) {
                Object item = items.Current;
                flag = ((JsonNode)item).GetName().Equals(name);
                if (flag) {
                  node = (JsonNode)item;
                  break;
                }
              }
            } finally {
              if (items is IDisposable) {
                ((IDisposable)items).Dispose();
              }
            }
            flag = node == null;
            if (flag) {
              break;
            }
          } else {
            bool found = false;
            int foundIndex = -1;
            for (int c = 0; !found && (c < node.GetChildren().V()); c++) {
              flag = !node.GetChild(c).GetName().Equals(name);
              if (!flag) {
                found = true;
                foundIndex = c;
              }
            }
            flag = found;
            if (!flag) {
              break;
            }
            node = node.GetChild(foundIndex);
            // Indexes are followed one level at a time, and an index at or beyond the child count
            // returns without clearing anything. On the root segment indexes are not followed, so
            // an indexed root path clears the whole root.
            flag = indexes[0] >= 0;
            if (flag) {
              for (int level = 0; level < indexes.Length; level++){
                flag = indexes[level] < node.GetChildren().V();
                if (flag) {
                  node = node.GetChild(indexes[level]);
                } else {
                  return;
                }
              }
            }
          }

          flag = isLast;
          if (flag) {
            // Only the children are removed. The node keeps its own kind and value.
            node.ClearChildren();
          }
        }
    }

    /// <summary>
    /// Mirrors the parsed value at jsonPath onto path. For {"a":[1,2]} added at x, the named child
    /// a is found at "$.a" and treated as a container. Recursion on "x/a" then adds x/a[0] and
    /// x/a[1], with value types taken from ToValueType.
    /// </summary>
    private void AddJsonValue(JsonWriter reader, string jsonPath, string path) {
        String position = jsonPath;
        reader.g(position);
        int count = reader.i();
        for (int i = 0; i < count; i++) {
          // With type code 1 at the container, items are addressed by position, both in the reader
          // as ".[i]" and in the output path as "[i]".
          bool flag = reader.b() == 1;
          if (flag) {
            Object[] itemPath = new Object[] { position, ".[", i, "]" };
            position = String.Concat(itemPath);
            reader.g(position);
            // Codes 1 and 0 are the only two this method descends into, and any other code is a
            // leaf passed to AddXPath. Leaves whose code maps to a specific value type take
            // AddXPath's plain-value route instead of being parsed again.
            flag = reader.b() == 1 || reader.b() == 0;
            if (flag) {
              Object[] childPath = new Object[] { path, "[", i, "]" };
              this.AddJsonValue(reader, position, String.Concat(childPath));
            } else {
              Object[] valuePath = new Object[] { path, "[", i, "]" };
              this.AddXPath(String.Concat(valuePath), reader.U(), this.ToValueType(reader.b()));
            }
          } else {
            // With code 0, items are addressed by name. The value of E() after selecting item i is
            // appended to both the reader position and the output path.
            flag = reader.b() == 0;
            if (flag) {
              Object[] itemPath = new Object[] { position, ".[", i, "]" };
              reader.g(String.Concat(itemPath));
              position = position + "." + reader.E();
              flag = reader.b() == 1 || reader.b() == 0;
              if (flag) {
                this.AddJsonValue(reader, position, path + "/" + reader.E());
              } else {
                this.AddXPath(path + "/" + reader.E(), reader.U(), this.ToValueType(reader.b()));
              }
            }
          }
          // The container is selected again after each item, because the next pass reads the type
          // of the current selection and would otherwise see the child's type.
          position = jsonPath;
          reader.g(position);
        }
    }

    // This function is used to convert the JSON token type to the JSON element type.
    private int ToValueType(int tokenType){
      int c;
      // Codes 2 to 5 map to the string, number, boolean and null value types. Every other code,
      // including the two container codes, gives the default type.
      switch (tokenType) {
        case 3:
          c = JsonNodeBase<JsonNode>.NumberValueType;
          break;
        case 4:
          c = JsonNodeBase<JsonNode>.BooleanValueType;
          break;
        case 5:
          c = JsonNodeBase<JsonNode>.NullValueType;
          break;
        case 2:
          c = JsonNodeBase<JsonNode>.StringValueType;
          break;
        default:
          c = JsonNodeBase<JsonNode>.DefaultValueType;
          break;
        }

         return c;
    }

    // This method will simply add a number of Null elements to an object.
    // Used to pad an object with Null values in the JSON file.
    private void PadWithNulls(JsonNode node, int count, int nodeKind) {
      //  Need to add elements
      for (int i = node.GetChildren().V(); i < count; i++)
        node.AddChild(new JsonNode(nodeKind, "", (string)null, JsonNodeBase<JsonNode>.NullValueType));
     }

    /// <summary>
    /// Moves current down through the index list, creating missing array slots. If current is not
    /// yet an array, its existing value or children become item 0, so "a": 5 followed by a[1] gives
    /// [5, v]. For b[1][2] on a new array, level 0 pads one array-kind null, appends an array at 1
    /// and descends. Level 1 then pads two null elements and appends the value at 2, giving [null,
    /// [null, null, v]].
    /// </summary>
    private void AddIndexedPath(int[] indexes, bool isLast, int nodeKind, string value, int valueType) {
      // Convert the current element into an array that holds its existing content.
      JsonNode child = null;
      bool flag = this.current.GetNodeKind() != JsonNodeBase<JsonNode>.ArrayNodeType;
      if (flag) {
        flag = this.current.GetNodeKind() == JsonNodeBase<JsonNode>.ElementNodeType;
        if (flag) {
          child = new JsonNode(JsonNodeBase<JsonNode>.ElementNodeType, "", this.current.GetValue(), this.current.GetValueType());
        } else {
          child = new JsonNode(JsonNodeBase<JsonNode>.ObjectNodeType, "", "", JsonNodeBase<JsonNode>.DefaultValueType, this.current.GetChildren());
        }
        this.current.SetNodeKind (JsonNodeBase<JsonNode>.ArrayNodeType);
        this.current.ClearChildren();
        this.current.AddChild(child);
        child = null;
      }

      for (int level = 0; level < indexes.Length; ++level) {
        flag = isLast;
        if (flag) {
          // Needs to be a value
          this.PadWithNulls(this.current, indexes[level], level == indexes.Length - 1 ? JsonNodeBase<JsonNode>.ElementNodeType : nodeKind);
        } else {
          // Needs to be an object
            this.PadWithNulls(this.current, indexes[level], level == indexes.Length - 1 ? JsonNodeBase<JsonNode>.ObjectNodeType : nodeKind);
        }

        // After padding, an index equal to the child count is the next free slot, while a smaller
        // index reuses the item already there.
        flag = indexes[level] == this.current.GetChildren().V();
        if (flag) {
          flag = level == indexes.Length - 1;
          if (flag) {
            flag = isLast;
            if (flag) {
              // A null value is appended only when the value type is the null type. Otherwise no
              // item is created and current stays on the array.
              flag = value == null && valueType != JsonNodeBase<JsonNode>.NullValueType;
              if (!flag) {
                child = new JsonNode(JsonNodeBase<JsonNode>.ElementNodeType, "", value, valueType);
              }
            } else {
              child = new JsonNode(JsonNodeBase<JsonNode>.ObjectNodeType, "", "");
            }
          } else {
            child = new JsonNode(nodeKind, "", "");
          }
          flag = child != null;
          if (flag) {
            this.current.AddChild(child);
            this.current = child;
          }
        } else {
          // Dig down into the child elements.
          this.current = this.current.GetChild(indexes[level]);
          flag = level == indexes.Length - 1;
          if (flag) {
            flag = isLast;
            if (flag) {
              // An existing item that already has children keeps them and ignores the value.
              flag = this.current.GetChildren().V() == 0;
              if (flag) {
                this.current.SetNodeKind (JsonNodeBase<JsonNode>.ElementNodeType);
                this.current.SetValue (value);
                this.current.SetValueType (valueType);
              }
            } else {
              this.current.SetNodeKind (JsonNodeBase<JsonNode>.ObjectNodeType);
            }
          } else {
            this.current.SetNodeKind (JsonNodeBase<JsonNode>.ArrayNodeType);
          }
        }
      }
    }

    // This function parses the array indexes of an XPath element
    private int[] ParseIndexes(string part) {
      int[] result;
      // A segment without ']' counts as unindexed and returns {-1}.
      bool flag = part.IndexOf(']') > 0;
      if (flag) {
        string[] pieces = ExpressionUtil.jj(part, true, ']');
        int[] indexes = new int[pieces.Length];
        for (int i = 0; i < pieces.Length; i++) {
          // The text after each piece's '[' must convert to a number. Any failure becomes a
          // LogException naming the whole segment, which AddXPath rethrows as ConversionException.
          try {
            int start = pieces[i].IndexOf('[');
            indexes[i] = ExpressionUtil.qE(pieces[i].Substring(start + 1));
          } catch (System.Exception) {
            throw new LogException("JsonWriter Error", "Illegal XPath, predicate only supports indicies. XPath=" + part);
          }
        }
        result = indexes;
      } else {
        result = new int[1] { -1 };
      }
      return result;
    }

    // This method looks at an XPath element strips off the '[ ]' brackets and returns the base name
    private string GetBaseName(string part){
      int start = part.IndexOf('[');
      string s;
      bool flag = start >= 0;
      if (flag) {
        s = StringUtil2.i(part, 0, start);
      } else {
        s = part;
      }
      return s;
    }
    /// <summary>
    /// This method converts the elements into a JSON string.
    /// </summary>
    public override string ToString() {
      this.output.l (0);
      for (int i = 0; i < this.roots.g(); i++)
        ((JsonNode)this.roots.g(i)).WriteTo ("", this.output, this.prettyPrint);
      string result;
      // A document whose whole rendering is "[]" or "{}" is returned as an empty string, as is a
      // document with no roots.
      if (!this.output.ToString().Equals("[]") && !this.output.ToString().Equals("{}")) {
        result = this.output.ToString();
      } else {
        result = "";
      }
      return result;
    }
  }
}
