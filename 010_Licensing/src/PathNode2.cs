using System;

namespace Licensing {
  /// <summary>
  /// This is a simple stack object to track xpath elements recursively.</summary>
  /// <remarks>
  /// This is a simple stack object to track xpath elements recursively.</remarks>
  internal sealed class PathNode2 {
    /// <summary>Temporary variable that stores the token context.</summary>
    /// <remarks>Temporary variable that stores the token context.</remarks>
    private string name = "";

    /// <summary>Temporary variable that stores the token value.</summary>
    /// <remarks>Temporary variable that stores the token value.</remarks>
    private NodeList values = new NodeList();

    /// <summary>Parent element.</summary>
    /// <remarks>Parent element.</remarks>
    private PathNode2 parent = null;

    /// <summary>Array that contains all the child nodes.</summary>
    /// <remarks>Array that contains all the child nodes.</remarks>
    private ItemList2<PathNode2> children = new ItemList2<PathNode2>();

    /// <summary>Tracks whether an element was added to the stack that wasn't consumed.</summary>
    /// <remarks>
    /// Tracks whether an element was added to the stack that wasn't consumed.  If a node has
    /// multiple children that weren't consumed, arrays need to be added.
    /// </remarks>
    private bool merged = false;

    /// <summary>Constructor</summary>
    /// <remarks>Constructor</remarks>
    public PathNode2() {
    }

    /// <summary>Gets the context variable.</summary>
    /// <remarks>Gets the context variable.</remarks>
    public String GetName() {
      String r = this.name;

      return r;
    }

    /// <summary>Sets the context variable.</summary>
    /// <remarks>Sets the context variable.</remarks>
    public void SetName(String value) {
      this.name = value;
    }

    /// <summary>Gets the parent element.</summary>
    /// <remarks>Gets the parent element.</remarks>
    public PathNode2 GetParent() {
      PathNode2 r = this.parent;

      return r;
    }

    /// <summary>Sets the parent element.</summary>
    /// <remarks>Sets the parent element.</remarks>
    public void SetParent(PathNode2 value) {
      this.parent = value;
    }

    /// <summary>Gets the child elements.</summary>
    /// <remarks>Gets the child elements.</remarks>
    public ItemList2<PathNode2> GetChildren() {
      ItemList2<PathNode2> r = this.children;

      return r;
    }

    /// <summary>Adds a child to the stack, also sets some properties..</summary>
    /// <remarks>Adds a child to the stack, also sets some properties..</remarks>
    public void AddChild(PathNode2 child) {
      bool f;
      // A node that has a parent becomes merged once a child with a different name follows a
      // previous one; the root node never merges.
      f = this.parent != null && this.merged == false;
      if (f) {
        // The flag is never cleared here, so one change of name marks the node merged for good.
        f = this.GetChildren().V() > 0 && !(this.GetChildren().n(this.GetChildren().V() - 1).GetName().Equals(child.GetName()) == true);
        if (f) {
          this.SetMerged (true);
        }
      }
      this.children.Add (child);
    }

    /// <summary>This just returns the values so they can be modified by the element. </summary>
    /// <remarks>This just returns the values so they can be modified by the element. </remarks>
    public NodeList GetValues() {
      NodeList r = this.values;

      return r;
    }

    /// <summary>This sets whether or not it is an array. </summary>
    /// <remarks>This sets whether or not it is an array. </remarks>
    public void SetMerged(bool value) {
      this.merged = value;
    }

    /// <summary>This returns whether or not it is an array. </summary>
    /// <remarks>This returns whether or not it is an array. </remarks>
    public bool IsMerged() {
      bool r = this.merged;

      return r;
    }

    /// <summary>Clears the object.</summary>
    /// <remarks>Clears the object.</remarks>
    public void Detach() {
      // Detach drops only the links to parent and children; the node's stored values are kept.
      this.parent = null;
      this.children.Clear();
    }
  }
}
