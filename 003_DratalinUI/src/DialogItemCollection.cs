/*
 * Narrows the inherited indexer to DialogItem over the same backing list, casting on read and
 * raising CollectionChanged after each write.
 */
namespace Dratalin.UI
{
	public class DialogItemCollection : ListItemCollection, System.Collections.IList
	{
        public new DialogItem this[int index]
        {
            get
            {
                return (DialogItem)this.m_List[index];
            }
            set
            {
                this.m_List[index] = value;
                RaiseCollectionChanged();
            }
        }

		public DialogItemCollection ()
		{
		}
	}
}
