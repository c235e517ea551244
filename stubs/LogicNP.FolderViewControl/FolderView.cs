// Stands in for LogicNP's FolderView control (a third-party shell folder tree): a real TreeView over the
// file system, with "My Computer" as its root, the drives below it, folders (and files when ShowFiles is set)
// loaded when a node is first opened, custom nodes added by the program, overlay icons and a context menu
// that the program fills on PopupContextMenu.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace LogicNP.FolderViewControl
{
    public enum SpecialFolders { Desktop = 0, Drives = 17 }

    public enum NodeAddRelationTypes { First = 0, Last = 1, NodeRelationCHILD = 6, LastChild = 6, AddAsLastChild = 6 }

    /// <summary>
    /// Empty in this stub, whereas the real PIDL wraps a shell item ID list.
    /// </summary>
    public class PIDL { }

    public class FolderViewEventArgs : EventArgs
    {
        public FolderViewEventArgs(FOVTreeNode node) { Node = node; }
        public FOVTreeNode Node { get; set; }
    }

    public class FolderViewCancelEventArgs : FolderViewEventArgs
    {
        public FolderViewCancelEventArgs(FOVTreeNode node) : base(node) { }
        public bool Cancel { get; set; }
    }

    public class InitializeEventArgs : EventArgs { }

    public class ShellMenuItem
    {
        public string Caption { get; set; }
        public bool Separator { get; set; }
    }

    /// <summary>The context menu of a node, filled by the PopupContextMenu handler.</summary>
    public class ShellMenu
    {
        internal readonly List<ShellMenuItem> Items = new List<ShellMenuItem>();
        public ShellMenuItem AddItem(string caption) { var i = new ShellMenuItem { Caption = caption }; Items.Add(i); return i; }
        public void Clear() { Items.Clear(); }
    }

    public class PopupContextMenuEventArgs : FolderViewEventArgs
    {
        public PopupContextMenuEventArgs(FOVTreeNode node, ShellMenu menu) : base(node) { ShellMenu = menu; }
        public ShellMenu ShellMenu { get; }
    }

    public class FolderViewCustomContextMenuItemSelectEventArgs : FolderViewEventArgs
    {
        public FolderViewCustomContextMenuItemSelectEventArgs(FOVTreeNode node, string caption) : base(node) { Caption = caption; }
        public string Caption { get; }
    }

    public delegate void FolderViewEventHandler(object sender, FolderViewEventArgs e);
    public delegate void FolderViewCancelEventHandler(object sender, FolderViewCancelEventArgs e);
    public delegate void PopupContextMenuEventHandler(object sender, PopupContextMenuEventArgs e);
    public delegate void FolderViewCustomContextMenuItemSelectEventHandler(object sender, FolderViewCustomContextMenuItemSelectEventArgs e);
    public delegate void InitializeEventHandler(object sender, InitializeEventArgs e);

    public class FOVTreeNode : TreeNode
    {
        private static int nextId;
        internal bool Loaded;
        internal bool IsFolder;

        public FOVTreeNode(string displayName, string path) : base(displayName)
        {
            ID = ++nextId;
            Path = path;
        }

        public int ID { get; }
        public string Path { get; internal set; }
        public string DisplayName { get => Text; set => Text = value; }
        public object UserData { get; set; }
        public bool IsCustom { get; internal set; }
        public int OverlayIconIndex { get; set; }

        public bool Bold
        {
            get => NodeFont != null && NodeFont.Bold;
            set
            {
                var font = TreeView?.Font ?? Control.DefaultFont;
                NodeFont = value ? new Font(font, FontStyle.Bold) : null;
            }
        }

        public bool Expanded
        {
            get => IsExpanded;
            set { if (value) Expand(); else Collapse(); }
        }

        public new FOVTreeNode Parent => base.Parent as FOVTreeNode;

        public bool Selected
        {
            get => TreeView != null && TreeView.SelectedNode == this;
            set { if (value && TreeView != null) TreeView.SelectedNode = this; }
        }

        public FOVTreeNode NextSibling => NextNode as FOVTreeNode;

        /// <summary>The first child; with fill set, the children are loaded first if they were not yet.</summary>
        public FOVTreeNode GetChild(bool fill)
        {
            if (fill) (TreeView as FolderView)?.Fill(this);
            return Nodes.OfType<FOVTreeNode>().FirstOrDefault();
        }

        public void Delete() { Remove(); }
    }

    public class FolderView : TreeView
    {
        private const string Placeholder = "\u0001";
        private readonly ContextMenuStrip menuStrip = new ContextMenuStrip();
        private readonly List<int> overlays = new List<int>();
        private bool initialized;

        public FolderView()
        {
            ImageList = new ImageList { ColorDepth = ColorDepth.Depth32Bit, ImageSize = new Size(16, 16) };
            ImageList.Images.Add(SystemIcons.WinLogo.ToBitmap());
            HideSelection = false;
        }

        /// <summary>
        /// AllowDragDrop, ShowSpecialFolders and ShowUIDialogs are only stored in this stub and
        /// change nothing. The real control acts on them, for instance by allowing files to be
        /// dragged between folders.
        /// </summary>
        public bool AllowDragDrop { get; set; }
        public bool AllowNodeRenaming { get => LabelEdit; set => LabelEdit = value; }
        public bool ShowFiles { get; set; }
        public bool ShowSpecialFolders { get; set; }
        public bool ShowUIDialogs { get; set; }

        public new event FolderViewEventHandler AfterSelect;
        public event FolderViewEventHandler NodeAdd;
        public event FolderViewEventHandler NodeClick;
        public new event FolderViewCancelEventHandler BeforeExpand;
        public event PopupContextMenuEventHandler PopupContextMenu;
        public event FolderViewCustomContextMenuItemSelectEventHandler CustomContextMenuItemSelect;
        public event InitializeEventHandler Initialize;

        public new FOVTreeNode SelectedNode
        {
            get => base.SelectedNode as FOVTreeNode;
            set => base.SelectedNode = value;
        }

        /// <summary>Makes "My Computer" with the drives of this machine the root of the tree.</summary>
        public void SetSpecialFolderAsRoot(SpecialFolders folder)
        {
            // The folder argument is not read, so this stub always roots at My Computer, even for
            // SpecialFolders.Desktop. The real control roots the tree at the special folder asked
            // for.
            Nodes.Clear();
            // The shell names My Computer by its class id; paths that start with ":" are shell items, not files.
            var root = new FOVTreeNode("My Computer", "::{20D04FE0-3AEA-1069-A2D8-08002B30309D}") { Loaded = true };
            Nodes.Add(root);
            RaiseNodeAdd(root);
            IEnumerable<string> drives = System.IO.Path.DirectorySeparatorChar == '/'
                ? new[] { "/" } : Directory.GetLogicalDrives();
            foreach (var d in drives)
                AddFolderNode(root, d.TrimEnd('\\') == "" ? d : d.TrimEnd('\\'), d, true);
            root.Expand();
        }

        public void RefreshView()
        {
            // Only folders that are loaded and collapsed are reset, so they are read again on
            // their next expand. Expanded folders keep their old children here, while the real
            // control rescans them.
            foreach (FOVTreeNode n in AllNodes().Where(n => n.IsFolder && n.Loaded && !n.IsExpanded).ToList())
            {
                n.Nodes.Clear();
                n.Nodes.Add(new TreeNode(Placeholder));
                n.Loaded = false;
            }
        }

        public FOVTreeNode GetFirstNode() => Nodes.OfType<FOVTreeNode>().FirstOrDefault();

        public FOVTreeNode GetNodeFromID(int id) => AllNodes().FirstOrDefault(n => n.ID == id);

        public int AddCustomIcon(Icon icon)
        {
            ImageList.Images.Add(icon.ToBitmap());
            return ImageList.Images.Count - 1;
        }

        /// <summary>Registers an image as an overlay and gives its overlay index (1-based).</summary>
        public int SetOverlayIcon(int imageIndex)
        {
            // The index is only recorded and this stub draws no overlay, so OverlayIconIndex on a
            // node shows nothing. The real control paints the overlay over the node's icon.
            overlays.Add(imageIndex);
            return overlays.Count;
        }

        public FOVTreeNode AddCustomNode(FOVTreeNode relative, NodeAddRelationTypes relation, string displayName, int iconIndex, int selectedIconIndex)
        {
            // The relation is not read: the node always becomes the last child of relative, or the
            // last top-level node when relative is null. The real control places it as
            // NodeAddRelationTypes asks.
            var node = new FOVTreeNode(displayName, (relative?.Path ?? "") + "\\" + displayName)
            {
                IsCustom = true, Loaded = true, ImageIndex = iconIndex, SelectedImageIndex = selectedIconIndex
            };
            if (relative == null) Nodes.Add(node); else relative.Nodes.Add(node);
            RaiseNodeAdd(node);
            return node;
        }

        /// <summary>Selects the node of a path, opening the folders on the way.</summary>
        public FOVTreeNode SelectNode(string path, bool expand)
        {
            var node = FindPath(path);
            if (node != null) SelectedNode = node;
            return node;
        }

        /// <summary>Selects the child of the selected node (or of the root) that has this display name.</summary>
        public FOVTreeNode SelectChild(string displayName)
        {
            var parent = SelectedNode ?? GetFirstNode();
            if (parent == null) return null;
            Fill(parent);
            var node = parent.Nodes.OfType<FOVTreeNode>().FirstOrDefault(n => string.Equals(n.DisplayName, displayName, StringComparison.OrdinalIgnoreCase));
            if (node != null) SelectedNode = node;
            return node;
        }

        private static string Norm(string p) => (p ?? "").Replace('/', '\\').TrimEnd('\\').ToLowerInvariant();

        private FOVTreeNode FindPath(string path)
        {
            var want = Norm(path);
            var root = GetFirstNode();
            if (root == null) return null;
            if (want == Norm(root.Path)) return root;
            if (want.StartsWith(":")) return null;
            var level = root;
            while (level != null)
            {
                Fill(level);
                FOVTreeNode next = null;
                foreach (FOVTreeNode child in level.Nodes.OfType<FOVTreeNode>())
                {
                    var cp = Norm(child.Path);
                    if (cp == want) return child;
                    if (want.StartsWith(cp == "\\" ? cp : cp + "\\")) { next = child; break; }
                }
                level = next;
            }
            return null;
        }

        private IEnumerable<FOVTreeNode> AllNodes()
        {
            var stack = new Stack<TreeNode>(Nodes.Cast<TreeNode>());
            while (stack.Count > 0)
            {
                var n = stack.Pop();
                if (n is FOVTreeNode f) yield return f;
                foreach (TreeNode c in n.Nodes) stack.Push(c);
            }
        }

        private void AddFolderNode(FOVTreeNode parent, string name, string path, bool folder)
        {
            var node = new FOVTreeNode(name, path) { IsFolder = folder, Loaded = !folder };
            if (folder) node.Nodes.Add(new TreeNode(Placeholder));
            parent.Nodes.Add(node);
            RaiseNodeAdd(node);
        }

        internal void Fill(FOVTreeNode node)
        {
            if (node.Loaded) return;
            node.Loaded = true;
            node.Nodes.Clear();
            try
            {
                var dirs = Directory.GetDirectories(node.Path).OrderBy(d => d, StringComparer.OrdinalIgnoreCase).ToList();
                var files = ShowFiles ? Directory.GetFiles(node.Path).OrderBy(f => f, StringComparer.OrdinalIgnoreCase).ToList() : new List<string>();
                foreach (var d in dirs) AddFolderNode(node, System.IO.Path.GetFileName(d), d, true);
                foreach (var f in files) AddFolderNode(node, System.IO.Path.GetFileName(f), f, false);
            }
            catch (Exception) { }
        }

        private void RaiseNodeAdd(FOVTreeNode node) => NodeAdd?.Invoke(this, new FolderViewEventArgs(node));

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            if (!initialized)
            {
                initialized = true;
                Initialize?.Invoke(this, new InitializeEventArgs());
            }
        }

        protected override void OnBeforeExpand(TreeViewCancelEventArgs e)
        {
            base.OnBeforeExpand(e);
            if (e.Node is FOVTreeNode node)
            {
                Fill(node);
                var args = new FolderViewCancelEventArgs(node);
                BeforeExpand?.Invoke(this, args);
                e.Cancel = args.Cancel;
            }
        }

        protected override void OnAfterSelect(TreeViewEventArgs e)
        {
            base.OnAfterSelect(e);
            if (e.Node is FOVTreeNode node) AfterSelect?.Invoke(this, new FolderViewEventArgs(node));
        }

        protected override void OnNodeMouseClick(TreeNodeMouseClickEventArgs e)
        {
            base.OnNodeMouseClick(e);
            if (!(e.Node is FOVTreeNode node)) return;
            if (e.Button == MouseButtons.Left) { NodeClick?.Invoke(this, new FolderViewEventArgs(node)); return; }
            if (e.Button != MouseButtons.Right) return;
            SelectedNode = node;
            var menu = ShowMenu(node);
            menuStrip.Show(this, e.Location);
        }

        /// <summary>Asks the program for the node's menu (PopupContextMenu) and builds it; a chosen item raises CustomContextMenuItemSelect.</summary>
        internal ShellMenu ShowMenu(FOVTreeNode node)
        {
            // The menu holds only the items the PopupContextMenu handler adds. The real control
            // starts from the Windows shell's own context menu for the item and adds the custom
            // items to it.
            var menu = new ShellMenu();
            PopupContextMenu?.Invoke(this, new PopupContextMenuEventArgs(node, menu));
            menuStrip.Items.Clear();
            foreach (var item in menu.Items)
            {
                if (item.Separator) { menuStrip.Items.Add(new ToolStripSeparator()); continue; }
                var caption = item.Caption;
                menuStrip.Items.Add(caption, null, (s, a) => SelectMenuItem(node, caption));
            }
            return menu;
        }

        /// <summary>What choosing an item of the node's context menu does.</summary>
        public void SelectMenuItem(FOVTreeNode node, string caption)
        {
            CustomContextMenuItemSelect?.Invoke(this, new FolderViewCustomContextMenuItemSelectEventArgs(node, caption));
        }
    }
}
