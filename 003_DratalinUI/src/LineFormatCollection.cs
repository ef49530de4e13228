/*
 * Keeps an ordered list of line formats in an ArrayList and raises CollectionChanged after every
 * mutation made through either indexer, Add, Insert, Remove, RemoveAt or Clear. Reads such as
 * Count, Contains, IndexOf and enumeration pass straight to the list. ListItem drawing looks
 * formats up by line position, so the entry at index i styles text line i.
 */
using System;
using System.Collections;

namespace Dratalin.UI
{
    public class LineFormatCollection : System.Collections.IList
    {
        private ArrayList m_List;

        public event EventHandler CollectionChanged;

        private void RaiseCollectionChanged()
        {
            if (CollectionChanged != null)
                CollectionChanged(this, null);
        }

        public LineFormatCollection()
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
                // A value that is not a LineFormat throws InvalidCastException here before the
                // list changes, while Add and Insert accept any object without a check.
                this.m_List[index] = (LineFormat)value;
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
                return false;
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


        public virtual LineFormat this[int index]
        {
            get
            {
                return (LineFormat)m_List[index];
            }
            set
            {
                this.m_List[index] = value;
                RaiseCollectionChanged();
            }
        }

        public void Remove(object item)
        {
            // Removing an item that is not in the list leaves the list unchanged but still raises
            // CollectionChanged.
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
            // ArrayList.Add returns the new item's index, which equals the count before the call.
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
