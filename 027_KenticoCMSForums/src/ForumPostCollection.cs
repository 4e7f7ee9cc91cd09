using System;
using System.Collections;

namespace Kentico.CMS.Forums
{
    /// <summary>
    /// Collection of ForumPost objects.
    /// </summary>
    public class ForumPostCollection : CollectionBase
    {
        /// <summary>
        /// Index accessor.
        /// </summary>
        public ForumPost this[int index]
        {
            get
            {
                // The cast fails if a non-ForumPost object was put into the list.
                return ((ForumPost)List[index]);
            }
            set
            {
                List[index] = value;
            }
        }


        #region "CollectionBase methods"

        /// <summary>
        /// Adds specified item.
        /// </summary>
        public void Add(ForumPost item)
        {
            // Duplicates and nulls are not rejected.
            List.Add(item);
        }


        /// <summary>
        /// Returns true if the collection contains given value.
        /// </summary>
        public bool Contains(ForumPost value)
        {
            // Compares by reference.
            return List.Contains(value);
        }


        /// <summary>
        /// Copies collection to given array.
        /// </summary>
        public void CopyTo(Array array, int index)
        {
            List.CopyTo(array, index);
        }


        /// <summary>
        /// Searches for the specified object and returns the zero-based index of the first occurrence within entire the collection.
        /// </summary>
        public int IndexOf(ForumPost value)
        {
            // Returns -1 when the item is absent.
            return List.IndexOf(value);
        }


        /// <summary>
        /// Inserts an element into the collection at the specified index.
        /// </summary>
        public void Insert(int index, ForumPost value)
        {
            List.Insert(index, value);
        }


        /// <summary>
        /// Removes the first occurrence of a specific object from the collection.
        /// </summary>
        public void Remove(ForumPost value)
        {
            // Removes only the first matching reference.
            List.Remove(value);
        }
        #endregion    
    }
}
