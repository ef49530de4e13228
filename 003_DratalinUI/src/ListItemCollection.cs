/*
 * Stores list items in a protected ArrayList, which subclasses such as DialogItemCollection share.
 * It raises CollectionChanged after each change made through its indexers, Add, Insert, Remove,
 * RemoveAt or Clear. The owning control is held in Parent and handed to items as they are added,
 * so that their Text and Value setters can refresh it.
 */
using System;
using System.Collections;
using System.Windows.Forms;

namespace Dratalin.UI
{
	public class ListItemCollection : IList
	{
		/// <summary>
		/// Protected so subclasses can retype the indexer over the same storage.
		/// </summary>
		protected ArrayList m_List ;
		private Control m_Parent;

		internal Control Parent 
		{
			set { m_Parent = value; }
			get { return m_Parent; }
		}

		public event EventHandler CollectionChanged;

		internal ArrayList List 
		{
			// Swapping the backing list raises no CollectionChanged, so listeners are not told of
			// the swap.
			set { m_List = value; }
			get { return m_List; }
		
		}

		protected void RaiseCollectionChanged() 
		{
			if (CollectionChanged != null)
                CollectionChanged(this, null);
        }

		public ListItemCollection ()
		{
			m_List = new ArrayList();
		}

        #region IList Members

        object IList.this[int index]
        {
            get
            {
                return this.m_List[index];
            }
            set
            {
                // A value that is not a ListItem throws InvalidCastException before the list
                // changes.
                this.m_List[index] = (ListItem)value;
                RaiseCollectionChanged();
            }
        }

        public int Count
        {
            get
            {
                return this.m_List.Count;
            }
        }

        public bool IsSynchronized
        {
            get
            {
                return true;
            }
        }

        public object SyncRoot
        {
            get
            {
                return m_List.SyncRoot;
            }
        }

        public void CopyTo(Array ar, int index)
        {

        }


        public virtual ListItem this[int index]
        {
            get
            {
                return (ListItem)m_List[index];
            }
            set
            {
                this.m_List[index] = value;
                RaiseCollectionChanged();
            }
        }

        public void Remove(object item)
        {
            this.m_List.Remove(item);
            RaiseCollectionChanged();
        }


        public void Insert(int index, object item)
        {
            this.m_List.Insert(index, item);
            RaiseCollectionChanged();
        }

        public int Add(object item)
        {
            // Only Add assigns Parent, using the collection's Parent at the time of the call.
            // Items placed through Insert or an indexer keep the Parent they already had, and
            // setting the collection's Parent later does not update items already added.
            if (item is ListItem)
            {
                ListItem li = (ListItem)item;
                li.Parent = this.m_Parent;
            }

            int x = this.m_List.Add(item);
            RaiseCollectionChanged();
            return x;
        }

        public void Clear()
        {
            this.m_List.Clear();
            RaiseCollectionChanged();
        }

        public bool Contains(object item)
        {
            return this.m_List.Contains(item);
        }

        public int IndexOf(object item)
        {
            return this.m_List.IndexOf(item);
        }

        public bool IsFixedSize
        {
            get
            {
                return false;
            }
        }

        public bool IsReadOnly
        {
            get
            {
                return false;
            }
        }

        public void RemoveAt(int index)
        {
            this.m_List.RemoveAt(index);
            RaiseCollectionChanged();
        }

        #endregion

        #region IEnumerable Members

        public virtual IEnumerator GetEnumerator()
        {
            return this.m_List.GetEnumerator();
        }

        #endregion
    }
}
