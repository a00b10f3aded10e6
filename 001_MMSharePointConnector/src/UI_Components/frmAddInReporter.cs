using System;
using System.Drawing;
using System.Windows.Forms;

namespace MMSharePointConnector.UI_Components
{
    /// <summary>
    /// The sync activity window: the nested reporter's messages as a tree, one node per key path, child
    /// messages under their parent's node. NestedReporterUIController feeds it.
    /// </summary>
    public class frmAddInReporter : Form
    {
        private TreeView _treeView;

        public frmAddInReporter()
        {
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            _treeView = new TreeView();
            SuspendLayout();
            _treeView.Dock = DockStyle.Fill;
            _treeView.Name = "_treeView";
            _treeView.HideSelection = false;
            ClientSize = new Size(520, 360);
            Controls.Add(_treeView);
            Name = "frmAddInReporter";
            ShowInTaskbar = false;
            Text = Utils.GetAppName();
            ResumeLayout(false);
        }

        /// <summary>Adds the message under its parent's node (at the top when the parent is not shown).</summary>
        public void AddMessage(string parentKey, string key, string message, ReporterMessageType messageType, DateTime timeStamp)
        {
            TreeNode parent = findNode(parentKey);
            TreeNodeCollection nodes = parent != null ? parent.Nodes : _treeView.Nodes;
            TreeNode node = nodes.Add(NestedActivityReporter.AppendKey(parentKey, key), timeStamp.ToString("HH:mm:ss") + "  " + message);
            node.ForeColor = colorOf(messageType);
            node.EnsureVisible();
        }

        /// <summary>Replaces (or, with append, extends) the node's text; a message with no node yet is added.</summary>
        public void UpdateMessage(string parentKey, string key, string message, ReporterMessageType messageType,
            DateTime start, DateTime end, TimeSpan duration, bool append)
        {
            TreeNode node = findNode(NestedActivityReporter.AppendKey(parentKey, key));
            if (duration.Ticks > 0)
                message += "(" + duration.TotalSeconds.ToString("0.0") + " s)";
            if (node == null)
            {
                AddMessage(parentKey, key, message, messageType, end);
                return;
            }
            node.Text = append ? node.Text + " " + message : end.ToString("HH:mm:ss") + "  " + message;
            node.ForeColor = colorOf(messageType);
        }

        public void RemoveMessage(string key)
        {
            findNode(key)?.Remove();
        }

        private TreeNode findNode(string keyPath)
        {
            if (Utils.IsBlank(keyPath))
                return null;
            TreeNode[] found = _treeView.Nodes.Find(keyPath, true);
            return found.Length > 0 ? found[found.Length - 1] : null;
        }

        private static Color colorOf(ReporterMessageType messageType)
        {
            if ((messageType & ReporterMessageType.Error) != 0)
                return Color.Firebrick;
            if ((messageType & (ReporterMessageType.Warning | ReporterMessageType.Cancelled)) != 0)
                return Color.DarkOrange;
            if ((messageType & (ReporterMessageType.Details | ReporterMessageType.O365Commands)) != 0)
                return Color.Gray;
            return SystemColors.WindowText;
        }
    }
}
