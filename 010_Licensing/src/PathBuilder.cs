/*
 * Turns a stream of AddPath, SetAttributes and AddTextValue calls into trees of PathNode objects,
 * marking each path Unset when first seen, Pending once it gains a child and Closed when it
 * repeats. AddChild hands its sharedStates map to the child, so all builders in one family see
 * each other's states, while localStates holds this builder's own view. AddPath nests each new
 * node under currentNode and AddTextValue climbs back one level, so the calls must come in
 * document order; a repeated path opens ElementCursor trees on the nodes involved.
 */
using System;
namespace Licensing {
internal class PathBuilder
{
	private string name = string.Empty;
	private PathBuilder parent = null;
	private ItemList2<PathBuilder> children;
	private RenameMap<string, int> localStates;
	/// <summary>
	/// Replaced by the map handed to the constructor, so every builder made through AddChild shares
	/// one map; only ClearAll empties it.
	/// </summary>
	private RenameMap<string, int> sharedStates;
	private ItemList2<PathNode> nodes;
	private PathNode rootNode;
	private PathNode currentNode;
	private bool indent;
	/// <summary>
	/// AddPath compares these numerically, so the order Unset &lt; Pending &lt; Closed matters.
	/// </summary>
	public static readonly int Unset = 0;
	public static readonly int Pending = 1;
	public static readonly int Closed = 2;
	private PathBuilder(bool indent, RenameMap<string, int> states)
	{
		this.children = new ItemList2<PathBuilder>();
		this.localStates = new RenameMap<string, int>();
		this.sharedStates = new RenameMap<string, int>();
		this.nodes = new ItemList2<PathNode>();
		this.rootNode = null;
		this.currentNode = null;
		this.indent = true;
		this.indent = indent;
		if (states != null)
		{
			this.sharedStates = states;
		}
	}
	public PathBuilder GetParent()
	{
		PathBuilder result = this.parent;
		return result;
	}
	public void SetParent(PathBuilder builder)
	{
		this.parent = builder;
	}
	public PathBuilder AddChild(string path, string qualifiedName)
	{
		PathBuilder child = new PathBuilder(this.indent, this.sharedStates);
		child.rootNode = new PathNode(path, qualifiedName);
		child.SetName(path);
		child.SetParent(this);
		this.children.Add(child);
		PathBuilder result = child;
		return result;
	}
	public ItemList2<PathBuilder> GetChildren()
	{
		ItemList2<PathBuilder> result = this.children;
		return result;
	}
	public string GetName()
	{
		string result = this.name;
		return result;
	}
	public void SetName(string value)
	{
		this.name = value;
	}
	public RenameMap<string, int> GetIndexMap()
	{
		RenameMap<string, int> result = this.sharedStates;
		return result;
	}
	public int GetNodeCount()
	{
		int result = this.nodes.V();
		return result;
	}
	public PathNode GetRootNode()
	{
		PathNode result = this.rootNode;
		return result;
	}
	public ItemList2<PathNode> GetNodes()
	{
		ItemList2<PathNode> result = this.nodes;
		return result;
	}
	public PathNode GetNode(int index)
	{
		PathNode result = this.nodes.n(index);
		return result;
	}
	public void AddPath(string path, string qualifiedName)
	{
		int state = -1;
		if (this.sharedStates.ContainsKey(path))
		{
			state = this.sharedStates.h(path);
		}
		else
		{
			state = PathBuilder.Unset;
			this.sharedStates.X(path, PathBuilder.Unset);
		}
		// The repeat checks below run only when this builder already has the path at a state no
		// lower than the shared one. Example: another builder raised '/a/b' to Closed (2) while it
		// is Unset (0) here, so 2 > 0 and only the local entry is raised.
		if (!this.localStates.ContainsKey(path) || state > this.localStates.h(path))
		{
			this.localStates.X(path, state);
		}
		else
		{
			// An Unset repeat becomes Closed only if an earlier node with this path is found and
			// reopened among this builder's nodes; the parent's nodes are then searched as well.
			if (this.localStates.h(path) == PathBuilder.Unset)
			{
				if (this.OpenMatchingNode(this.nodes, path))
				{
					PathBuilder parentBuilder = this.GetParent();
					if (parentBuilder != null)
					{
						this.OpenMatchingNode(parentBuilder.GetNodes(), path);
					}
					state = PathBuilder.Closed;
					this.sharedStates.X(path, PathBuilder.Closed);
					this.localStates.X(path, PathBuilder.Closed);
				}
			}
			else
			{
				// A Pending or Closed path becomes Closed when there is no current node or the
				// current node already has a child with this path.
				if (this.currentNode == null || this.currentNode.HasChildNode(path))
				{
					state = PathBuilder.Closed;
					this.sharedStates.X(path, PathBuilder.Closed);
					this.localStates.X(path, PathBuilder.Closed);
				}
			}
		}
		// The current node is about to get a child, so an Unset current path becomes Pending in
		// both maps.
		if (this.currentNode != null && this.localStates.ContainsKey(this.currentNode.GetName()))
		{
			int currentState = this.localStates.h(this.currentNode.GetName());
			if (currentState == PathBuilder.Unset)
			{
				this.sharedStates.X(this.currentNode.GetName(), PathBuilder.Pending);
				this.localStates.X(this.currentNode.GetName(), PathBuilder.Pending);
			}
		}
		PathNode node = new PathNode(path, qualifiedName);
		if (state == PathBuilder.Closed)
		{
			node.Open(path, this.indent);
			node.SetTopName(qualifiedName);
		}
		if (this.currentNode == null)
		{
			this.nodes.Add(node);
			this.currentNode = node;
		}
		else
		{
			this.currentNode.AddChildNode(node);
			node.SetParentNode(this.currentNode);
			// A node opens when it gets its first child: its cursor's top is its local name, and
			// its attributes are copied, cleared and added back so they also reach that cursor;
			// the copies are needed because ClearAttributes empties the lists being read.
			if (!this.currentNode.IsOpen())
			{
				this.currentNode.Open(this.currentNode.GetName(), this.indent);
				this.currentNode.SetTopName(this.currentNode.GetLocalName());
				string[] names = (string[])this.currentNode.GetAttributeNames().s().Clone();
				string[] values = (string[])this.currentNode.GetAttributeValues().s().Clone();
				this.currentNode.ClearAttributes();
				for (int index = 0; index < names.Length; index++)
				{
					this.currentNode.AddAttribute(names[index], values[index]);
				}
			}
			// Every ancestor's cursor gets the same element pushed, so each ancestor's XML
			// contains the new child.
			this.currentNode.SetTopName(qualifiedName);
			PathNode ancestor = this.currentNode.GetParentNode();
			while (ancestor != null)
			{
				ancestor.SetTopName(qualifiedName);
				ancestor = ancestor.GetParentNode();
			}
			this.currentNode = node;
		}
	}
	public void SetAttributes(string name, string value)
	{
		if (this.currentNode == null)
		{
			if (this.rootNode != null)
			{
				this.rootNode.AddAttribute(name, value);
			}
		}
		else
		{
			this.currentNode.AddAttribute(name, value);
			PathNode ancestor = this.currentNode.GetParentNode();
			while (ancestor != null)
			{
				ancestor.AddAttribute(name, value);
				ancestor = ancestor.GetParentNode();
			}
		}
	}
	/// <summary>
	/// Text ends the current element: it goes to the current node and each ancestor, each
	/// ancestor's cursor is popped with CloseTop, and currentNode moves up one level; with no
	/// current node nothing happens.
	/// </summary>
	public void AddTextValue(string path, string text)
	{
		if (this.currentNode == null)
		{
			return;
		}
		this.currentNode.AddText(text);
		PathNode ancestor = this.currentNode.GetParentNode();
		while (ancestor != null)
		{
			ancestor.AddText(text);
			ancestor.CloseTop();
			ancestor = ancestor.GetParentNode();
		}
		this.currentNode = this.currentNode.GetParentNode();
	}
	/// <summary>
	/// sharedStates survives, since other builders in the family share it; ClearAll also clears it.
	/// </summary>
	public void Reset()
	{
		this.parent = null;
		this.localStates.Clear();
		this.currentNode = null;
		foreach (PathBuilder child in this.children)
		{
			child.Reset();
		}
		this.children.Clear();
		foreach (PathNode node in this.nodes)
		{
			node.Reset();
		}
		this.nodes.Clear();
	}
	public void ClearAll()
	{
		this.Reset();
		this.sharedStates.Clear();
	}
	/// <summary>
	/// Searches from newest to oldest and goes down into each node whose name is a string prefix of
	/// the path, moving on when nothing matches there. Prefix matching can also take "/a" for "/ab".
	/// </summary>
	private bool OpenMatchingNode(ItemList2<PathNode> list, string path)
	{
		for (int num = list.V() - 1; num >= 0; num--)
		{
			PathNode node = list.n(num);
			if (node.GetName().Equals(path))
			{
				string text = node.GetFirstText();
				node.Open(path, this.indent);
				node.SetTopName(node.GetLocalName());
				node.AddText(text);
				string[] names = (string[])node.GetAttributeNames().s().Clone();
				string[] values = (string[])node.GetAttributeValues().s().Clone();
				node.ClearAttributes();
				for (int index = 0; index < names.Length; index++)
				{
					node.AddAttribute(names[index], values[index]);
				}
				node.CloseTop();
				return true;
			}
			if (path.StartsWith(node.GetName()) && this.OpenMatchingNode(node.GetChildNodes(), path))
			{
				return true;
			}
		}
		return false;
	}
}
}
