using System;
using System.Collections;

namespace Kentico.CMS.Forums
{
    /// <summary>
    /// Collection of Forum objects.
    /// </summary>
    public class ForumCollection : CollectionBase
    {
        /// <summary>
        /// Index accessor.
        /// </summary>
        public Forum this[int index]
        {
            get
            {
                // The cast fails if a non-Forum object was put into the list.
                return ((Forum)List[index]);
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
        public void Add(Forum item)
        {
            // Duplicates and nulls are not rejected.
            List.Add(item);
        }


        /// <summary>
        /// Returns true if the collection contains given value.
        /// </summary>
        public bool Contains(Forum value)
        {
            // Compares by reference, not by forum ID.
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
        public int IndexOf(Forum value)
        {
            // Returns -1 when the item is absent.
            return List.IndexOf(value);
        }


        /// <summary>
        /// Inserts an element into the collection at the specified index.
        /// </summary>
        public void Insert(int index, Forum value)
        {
            List.Insert(index, value);
        }


        /// <summary>
        /// Removes the first occurrence of a specific object from the collection.
        /// </summary>
        public void Remove(Forum value)
        {
            // Removes only the first matching reference.
            List.Remove(value);
        }
        #endregion    
    }
}
