/*
 * Sorts a non-generic IList in place, ascending, by bubble sort, comparing elements through
 * IComparable and swapping neighbours with Remove and Insert.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace Extensions
{
    public static class ListExtension
    {
        public static void BubbleSort(this IList list)
        {
            // Each pass moves the largest element in positions 0..i to index i, so later passes
            // can stop one place earlier.
            for (int i = list.Count - 1; i >= 0; i--)
            {
                for (int j = 1; j <= i; j++)
                {
                    object left = list[j - 1];
                    object right = list[j];
                    // Throws InvalidCastException if an element does not implement IComparable.
                    if (((IComparable)left).CompareTo(right) > 0)
                    {
                        // Removing left shifts right down to j-1, so inserting at j swaps them.
                        list.Remove(left);
                        list.Insert(j, left);
                    }
                }
            }
        }
    }
}
