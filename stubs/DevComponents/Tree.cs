// Stand-in for DevComponents TreeGX: a tree of Node objects shown by a real WinForms TreeView inside the control.
// Each Node owns a TreeNode (its Cells' texts shown side by side); clicking a node selects it and raises NodeClick /
// NodeDoubleClick with TreeGXNodeMouseEventArgs. Node.PerformClick() is a user's click on the node.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace DevComponents.Tree
{
    public enum eCellPartLayout { Default, Horizontal, Vertical, ImageTextControl, TextBottom }

    /// <summary>Stored style values of a TreeGX element.</summary>
    public class ElementStyle : DevComponents.DotNetBar.ElementStyle { }

    public delegate void TreeGXNodeMouseEventArgsHandler(object sender, TreeGXNodeMouseEventArgs e);
    public class TreeGXNodeMouseEventArgs : EventArgs
    {
        public TreeGXNodeMouseEventArgs(Node node, MouseButtons button) { Node = node; Button = button; }
        public Node Node { get; }
        public MouseButtons Button { get; }
    }

    public class CellImages
    {
        internal Cell Owner;
        Image _image;
        public Image Image { get => _image; set { _image = value; Owner?.Node?.Sync(); } }
    }

    public class Cell
    {
        string _text = "";
        internal Node Node;
        public Cell() { Images = new CellImages { Owner = this }; }
        public string Text { get => _text; set { _text = value ?? ""; Node?.Sync(); } }
        public CellImages Images { get; }
    }

    public class CellCollection : Collection<Cell>
    {
        readonly Node _node;
        internal CellCollection(Node node) { _node = node; }
        protected override void InsertItem(int index, Cell item) { item.Node = _node; base.InsertItem(index, item); _node.Sync(); }
        protected override void SetItem(int index, Cell item) { item.Node = _node; base.SetItem(index, item); _node.Sync(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); _node.Sync(); }
        protected override void ClearItems() { base.ClearItems(); _node.Sync(); }
    }

    /// <summary>Child nodes of a node or the root nodes of a tree; each change moves the TreeNodes along.</summary>
    public class NodeCollection : Collection<Node>
    {
        readonly Func<TreeNodeCollection> _target;
        internal NodeCollection(Func<TreeNodeCollection> target) { _target = target; }
        protected override void InsertItem(int index, Node item)
        {
            item.Owner?.Remove(item);
            base.InsertItem(index, item);
            item.Owner = this;
            _target().Insert(index, item.TN);
            item.Sync();
        }
        protected override void SetItem(int index, Node item) { RemoveItem(index); InsertItem(index, item); }
        protected override void RemoveItem(int index) { var n = this[index]; base.RemoveItem(index); n.Owner = null; n.TN.Remove(); }
        protected override void ClearItems() { foreach (var n in this) n.Owner = null; base.ClearItems(); _target().Clear(); }
    }

    public class Node
    {
        internal readonly TreeNode TN;
        internal NodeCollection Owner;
        ElementStyle _style;
        bool _checkBox;
        public Node() { TN = new TreeNode { Tag = this }; Cells = new CellCollection(this); Cells.Add(new Cell()); Nodes = new NodeCollection(() => TN.Nodes); }
        public string Name { get => TN.Name; set => TN.Name = value; }
        public string Text { get => Cells.Count > 0 ? Cells[0].Text : ""; set { if (Cells.Count == 0) Cells.Add(new Cell()); Cells[0].Text = value; } }
        public CellCollection Cells { get; }
        public NodeCollection Nodes { get; }
        public object Tag { get; set; }
        public string DataKeyString { get; set; } = "";
        public Image Image { get => Cells.Count > 0 ? Cells[0].Images.Image : null; set { if (Cells.Count == 0) Cells.Add(new Cell()); Cells[0].Images.Image = value; } }
        /// <summary>
        /// CellPartLayout is only stored here and never changes how a node is shown, whereas TreeGX
        /// arranges a cell's image and text according to it.
        /// </summary>
        public eCellPartLayout CellPartLayout { get; set; }
        public bool CheckBoxVisible { get => _checkBox; set { _checkBox = value; Sync(); } }
        public bool Checked { get => TN.Checked; set => TN.Checked = value; }
        public bool Expanded { get => TN.IsExpanded; set { if (value) TN.Expand(); else TN.Collapse(); } }
        public int Index => Owner == null ? -1 : Owner.IndexOf(this);
        internal TreeGX TreeControl => TN.TreeView?.Parent as TreeGX;
        public ElementStyle Style { get => _style; set { _style = value; Sync(); } }
        public void Expand() => TN.Expand();
        public void ExpandAll() => TN.ExpandAll();
        public void Remove() => Owner?.Remove(this);
        /// <summary>A user's left click on the node: selects it and raises the tree's NodeClick.</summary>
        public void PerformClick() => TreeControl?.ClickNode(this, MouseButtons.Left);
        /// <summary>Shows the node's cells, image, style and check box in its TreeNode.</summary>
        internal void Sync()
        {
            TN.Text = string.Join("  ", Cells.Select(c => c.Text).Where(t => t.Length > 0));
            if (_style != null) { TN.ForeColor = _style.TextColor; TN.BackColor = _style.BackColor; }
            var tree = TreeControl;
            if (tree == null) return;
            if (_checkBox) tree.View.CheckBoxes = true;
            TN.ImageKey = TN.SelectedImageKey = tree.ImageKey(Image);
            foreach (var n in Nodes) n.Sync();
        }
    }

    /// <summary>
    /// NodeConnector is an empty component in this stub, so assigning it has no effect; in TreeGX
    /// it describes the lines drawn between connected nodes.
    /// </summary>
    public class NodeConnector : Component { }

    /// <summary>The tree control: a TreeView filling the control, holding the Nodes' TreeNodes.</summary>
    public class TreeGX : Panel
    {
        internal readonly TreeView View = new TreeView { Dock = DockStyle.Fill, HideSelection = false, ImageList = new ImageList { ColorDepth = ColorDepth.Depth32Bit } };
        readonly Dictionary<Image, string> _keys = new Dictionary<Image, string>();
        public TreeGX()
        {
            Controls.Add(View);
            Nodes = new NodeCollection(() => View.Nodes);
            View.NodeMouseClick += (s, e) => ClickNode(e.Node.Tag as Node, e.Button);
            View.NodeMouseDoubleClick += (s, e) => { if (e.Node.Tag is Node n) NodeDoubleClick?.Invoke(this, new TreeGXNodeMouseEventArgs(n, e.Button)); };
        }
        internal void ClickNode(Node n, MouseButtons button)
        {
            if (n == null) return;
            View.SelectedNode = n.TN;
            NodeClick?.Invoke(this, new TreeGXNodeMouseEventArgs(n, button));
        }
        internal string ImageKey(Image image)
        {
            if (image == null) return "";
            if (!_keys.TryGetValue(image, out var key)) { key = "i" + _keys.Count; _keys[image] = key; View.ImageList.Images.Add(key, image); }
            return key;
        }
        public NodeCollection Nodes { get; }
        public Node SelectedNode { get => View.SelectedNode?.Tag as Node; set => View.SelectedNode = value?.TN; }
        public event TreeGXNodeMouseEventArgsHandler NodeClick;
        public event TreeGXNodeMouseEventArgsHandler NodeDoubleClick;
        public Collection<ElementStyle> Styles { get; } = new Collection<ElementStyle>();

        float _zoom = 1;
        /// <summary>Zoom factor; scales the tree's font.</summary>
        public float Zoom { get => _zoom; set { if (value <= 0) return; View.Font = new Font(Font.FontFamily, Font.Size * value); _zoom = value; } }
    }
}
