// Stand-in for Aga.Controls.Tree (assembly Aga.Controls), an outside tree list control no registry
// serves: a ListView whose rows are the nodes of an ITreeModel, children listed under an expanded
// parent. Each row's content is the node's Tag, so cell templates bind to the model objects.
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Aga.Controls.Tree
{
    public interface ITreeModel
    {
        IEnumerable GetChildren(object parent);

        bool HasChildren(object parent);
    }

    public class TreeNode
    {
        private readonly TreeList mTree;
        private bool mIsExpanded;

        internal TreeNode(TreeList tree, TreeNode parent, object tag, bool isExpanded)
        {
            mTree = tree;
            Parent = parent;
            Tag = tag;
            mIsExpanded = isExpanded;
            IsExpandable = tree.Model.HasChildren(tag);
        }

        public object Tag { get; private set; }

        public TreeNode Parent { get; private set; }

        public bool IsExpandable { get; private set; }

        public int Level
        {
            get { return Parent == null ? 0 : Parent.Level + 1; }
        }

        public bool IsExpanded
        {
            get { return mIsExpanded; }
            set
            {
                if (mIsExpanded == value) return;
                mIsExpanded = value;
                mTree.Refresh();
            }
        }
    }

    public class TreeListItem : ListViewItem
    {
        public TreeNode Node { get; internal set; }
    }

    public class TreeList : ListView
    {
        private ITreeModel mModel;
        private readonly ObservableCollection<TreeNode> mRows = new ObservableCollection<TreeNode>();
        private readonly List<INotifyCollectionChanged> mWatched = new List<INotifyCollectionChanged>();

        public TreeList()
        {
            ItemsSource = mRows;
        }

        /// <summary>
        /// Setting the model lists its top level; null empties the list.
        /// </summary>
        public ITreeModel Model
        {
            get { return mModel; }
            set
            {
                mModel = value;
                Refresh();
            }
        }

        public TreeNode SelectedNode
        {
            get { return SelectedItem as TreeNode; }
        }

        protected override DependencyObject GetContainerForItemOverride()
        {
            return new TreeListItem();
        }

        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            return item is TreeListItem;
        }

        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            TreeNode node = (TreeNode)item;
            ((TreeListItem)element).Node = node;
            base.PrepareContainerForItemOverride(element, node.Tag);
        }

        /// <summary>
        /// Rebuilds the rows from the model, keeping which objects were expanded and selected.
        /// </summary>
        internal void Refresh()
        {
            HashSet<object> expanded = new HashSet<object>(mRows.Where(n => n.IsExpanded).Select(n => n.Tag));
            object selected = SelectedNode == null ? null : SelectedNode.Tag;

            foreach (INotifyCollectionChanged watched in mWatched)
                watched.CollectionChanged -= Children_CollectionChanged;
            mWatched.Clear();
            mRows.Clear();

            if (mModel != null)
                AddChildren(null, expanded);

            SelectedItem = mRows.FirstOrDefault(n => n.Tag == selected && selected != null);
        }

        private void AddChildren(TreeNode parent, HashSet<object> expanded)
        {
            IEnumerable children = mModel.GetChildren(parent == null ? null : parent.Tag);
            if (children == null) return;

            INotifyCollectionChanged notifying = children as INotifyCollectionChanged;
            if (notifying != null)
            {
                notifying.CollectionChanged += Children_CollectionChanged;
                mWatched.Add(notifying);
            }

            if (parent != null && !parent.IsExpanded) return;

            foreach (object child in children)
            {
                TreeNode node = new TreeNode(this, parent, child, expanded.Contains(child));
                mRows.Add(node);
                if (node.IsExpandable)
                    AddChildren(node, expanded);
            }
        }

        private void Children_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            Refresh();
        }
    }
}
