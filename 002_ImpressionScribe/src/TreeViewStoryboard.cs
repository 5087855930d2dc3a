using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Collections.ObjectModel;

namespace ImpressionScribe
{
	/// <summary>
	/// Parent and IsExpanded are not serialized, so a deserialized tree has null Parent links on
	/// every node until they are set again.
	/// </summary>
	[Serializable()]
	public class TreeViewStoryboard : ISerializable, ICloneable, System.ComponentModel.INotifyPropertyChanged
	{
		#region Properties
		public string SBID { get; set; }
		public string SBType { get; set; }
		public string Category { get; set; }



		public TreeViewStoryboard Parent { get; set; }

		private bool _isMapSelected = false;
		/// <summary>
		/// The actual selected node in the tree is the one that's dependent on this value, whereas a map storyboard
		/// can have it's background change in the treeview itself, without functioning as the 'selected node'
		/// </summary>
		public bool IsMapSelected
		{
			get
			{
				return _isMapSelected;
			}
			set
			{
				if (_isMapSelected == value) return; // Do nothing
				_isMapSelected = value;
				NotifyPropertyChanged("IsMapSelected"); // Tell binded elements about it.
			}
		}
		#endregion

		#region Class implementation
		public TreeViewStoryboard(string title, string sbid, string sbType, string category, TreeViewStoryboard parent, string identifier = null)
		{
			this.Title = title;
			this.SBID = sbid;
			this.SBType = sbType;
			this.Category = category;
			this.Parent = parent;
			this.Children = new ObservableCollection<TreeViewStoryboard>();
			if (identifier != null) this.Identifier = identifier;
		}
		#endregion

		#region Serialization implementation
		protected TreeViewStoryboard(SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
		{
			if (info == null) throw new ArgumentNullException("info");
			this.Title = (string)info.GetValue("Title", typeof(string));
			this.SBID = (string)info.GetValue("SBID", typeof(string));
			this.SBType = (string)info.GetValue("SBType", typeof(string));
			this.Identifier = (string)info.GetValue("Identifier", typeof(string));
			this.Category = (string)info.GetValue("Category", typeof(string));
			// Children is restored as a whole collection, so the constructor's empty collection is
			// not created on this path.
			this.Children = (ObservableCollection<TreeViewStoryboard>)info.GetValue("Children", typeof(ObservableCollection<TreeViewStoryboard>));
		}
		#endregion

		private string _title = string.Empty;
		public string Title { 
			get { return _title; } 
			set { 
				_title = value;
				NotifyPropertyChanged("Title"); // Tell binded elements about it.
			}
		}
		private string _identifier = string.Empty;
		public string Identifier { get {
				return _identifier;
			}
			set {
				_identifier = value;
				NotifyPropertyChanged("Identifier"); // Tell binded elements about it.
			}
		}
			

		private ObservableCollection<TreeViewStoryboard> _children;
		public ObservableCollection<TreeViewStoryboard> Children { get { return _children; } private set { _children = value; } }

		private bool _isExpanded;
		public bool IsExpanded
		{
			get
			{
				return _isExpanded;
			}
			set
			{
				if (_isExpanded == value) return; // Do nothing
				_isExpanded = value;
				NotifyPropertyChanged("IsExpanded"); // Tell binded elements about it.
			}
		}

		/// <summary>
		/// Gets the succeeding item in the Parent collection, or returns null
		/// </summary>
		public TreeViewStoryboard NextItem
		{
			get
			{
				if (this.Parent == null) return null;
				int MyIndex = Parent.Children.IndexOf(this);
				// IndexOf returns -1 if this node is missing from its parent's list, which would
				// make this return the first child.
				if (Parent.Children.Count <= MyIndex + 1) return null;
				return Parent.Children[MyIndex + 1];
			}
		}

		/// <summary>
		/// Gets the item before this one in the Parent collection, or null
		/// </summary>
		public TreeViewStoryboard PrevItem
		{
			get
			{
				if (this.Parent == null) return null;
				int MyIndex = Parent.Children.IndexOf(this);
				// Covers both the first position and a node that is absent from its parent's list.
				if (MyIndex <= 0) return null;
				return Parent.Children[MyIndex - 1];
			}
		}

		/// <summary>
		/// Counts all descendants, not just direct children. For example, two children with one
		/// grandchild under the first gives 3.
		/// </summary>
		public int ChildCount
		{
			get
			{
				return GetCountOf(_children);
			}
		}
		public bool Remove()
		{
			// Returns false when there is nothing to remove. The Parent link is left unchanged, so
			// callers reassign it themselves.
			if (Parent == null) return false; // Root can't be deleted
			if (Parent.Children.Count == 0) return false; // Empty collection
			if (!Parent.Children.Contains(this)) return false; // Node not even there
			Parent.Children.Remove(this);
			return true;
		}
		public void UpdateCount()
		{
			this.NotifyPropertyChanged("ChildCount");
		}

		private int GetCountOf(ObservableCollection<TreeViewStoryboard> parent)
		{
			// The node's own list adds nothing, and every nested list adds one for the child that
			// owns it. This makes the total the number of descendants.
			int current = (parent == this._children) ? 0 : 1;
			foreach (TreeViewStoryboard child in parent)
			{
				current += GetCountOf(child.Children);
			}
			return current;
		}

		#region ISerializable Members and INotifyPropertyChanged

		[System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags = System.Security.Permissions.SecurityPermissionFlag.SerializationFormatter)]
		public void GetObjectData(SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
		{
			if (info == null) throw new ArgumentNullException("info");
			info.AddValue("Title", this.Title);
			info.AddValue("SBID", this.SBID);
			info.AddValue("SBType", this.SBType);
			info.AddValue("Identifier", this.Identifier);
			info.AddValue("Category", this.Category);
			info.AddValue("Children", this.Children);
		}
		#endregion

        #region INotifyPropertyChanged Members

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// Notify PropertyChanged
		/// </summary>
		/// <param name="info"></param>
		protected void NotifyPropertyChanged(string info)
		{
			PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(info));
		}
		#endregion

		// ICloneable derived method
		public object Clone()
		{
			// Shallow copy: the clone shares the same Children collection and Parent, and has no
			// event subscribers copied in any useful way.
			return this.MemberwiseClone();
		}
	}
}
