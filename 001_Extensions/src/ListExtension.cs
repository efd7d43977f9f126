using System;
using System.Collections;
using System.Collections.Generic;

namespace Extensions
{
    public static class ListExtension
    {
        /// <summary>
        /// Every element must implement IComparable, or the cast throws. Each pass bubbles the
        /// largest remaining item to index i.
        /// </summary>
        public static void BubbleSort(this IList o)
        {
            for (int i = o.Count - 1; i >= 0; i--)
            {
                for (int j = 1; j <= i; j++)
                {
                    object o2 = o[j - 1];
                    object o3 = o[j];
                    if (((IComparable)o2).CompareTo(o3) > 0)
                    {
                        // Removing o2 shifts o3 down to j-1, so inserting at j swaps them.
                        o.Remove(o2);
                        o.Insert(j, o2);
                    }
                }
            }
        }
    }
}
