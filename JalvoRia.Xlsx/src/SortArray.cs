/*
 * Base for keeping a list sorted by a comparison that a subclass supplies in ChildCompare. The
 * list is passed into each call instead of being stored, so one instance can serve many lists.
 * SortedAddChild runs BinarySearch in FindOfNext mode to find the first element greater than the
 * new one, then hands that index to AddChild, which inserts there or appends when given -1. Equal
 * elements therefore stay in insertion order, with the newest placed after them. The list must
 * already be sorted ascending by ChildCompare; with the base ChildCompare, which treats all items
 * as equal, every add appends.
 */
using System;
using System.Collections.Generic;

namespace JalvoRia.Xlsx{
    internal class SortArray<T> : IDisposable {
        protected bool disposed;

        public void Dispose() {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) {
            if(!this.disposed) {
                this.disposed = true;
            }
        }

        //二分探索の結果
        // startIndex    child==items
        // startIndex+1  child>items
        internal int BinarySearch(T child, SearchMode searchMode, IList<T> items) {
            // An empty list gives -1, which SortedAddChild turns into an append.
            int count = items.Count;
            if(count <= 0) {
                return -1;
            }
            bool isSame = false;
            int absoluteUpperIndex = count;
            int absoluteLowerIndex = 0;
            int nextIndex = (absoluteUpperIndex + absoluteLowerIndex) / 2;
            int cmp;

            // Narrows the range [lower, upper) until next equals lower; index lower itself is
            // checked only after the loop. Example: for [1,3,3,5] and child 3, next=2 matches at
            // once.
            while(nextIndex != absoluteLowerIndex) {
                cmp = this.ChildCompare(items[nextIndex], child);
                if(cmp == 0) {
                    isSame = true;
                    break;
                }
                if(cmp < 0) {
                    absoluteLowerIndex = nextIndex;
                } else {
                    absoluteUpperIndex = nextIndex;
                }
                nextIndex = (absoluteUpperIndex + absoluteLowerIndex) / 2;
            }
            if(!isSame) {
                if(this.ChildCompare(items[nextIndex], child) == 0) {
                    isSame = true;
                }
            }
            switch(searchMode) {
            case SearchMode.Default:
                if(!isSame) {
                    return -1;
                }
                return nextIndex;
            // Walks back over equal elements: for [1,3,3,5] and child 3 the result is 1. With no
            // match, the search falls through to the forward scan.
            case SearchMode.FindOfStartPos:
                if(isSame && searchMode == SearchMode.FindOfStartPos) {
                    int startPos = nextIndex;
                    nextIndex--;
                    for(; nextIndex >= 0; nextIndex--) {
                        if(this.ChildCompare(items[nextIndex], child) != 0) {
                            break;
                        }
                        startPos = nextIndex;
                    }
                    return startPos;
                }
                break;
            }
            // Scans forward for the first element greater than child. For [1,3,3,5], child 3 gives
            // 3; child 6 runs off the end and gives -1.
            while(nextIndex < count) {
                if(this.ChildCompare(items[nextIndex], child) > 0) {
                    return nextIndex;
                }
                nextIndex++;
            }
            return -1;
        }

        //継承先で定義する、子同士の比較関数。item1-item2。item1がitem2より大きいなら正の値を返す。
        internal virtual int ChildCompare(T item1, T item2) {
            return 0;
        }

        //位置指定で追加する。insertPosition==-1のときは後ろに追加。
        internal virtual int AddChild(T child, int insertPosition, IList<T> items) {
            // An append returns the new count, which is one past the added item's index, while an
            // insert returns the insert index.
            if(insertPosition < 0) {
                items.Add(child);
                return items.Count;
            }
            if(insertPosition >= items.Count) {
                items.Add(child);
                return items.Count;
            } else {
                items.Insert(insertPosition, child);
                return insertPosition;
            }
        }

        //ソート済みの状態でchildを加える
        internal virtual int SortedAddChild(T child, IList<T> items) {
            int insertPosition = this.BinarySearch(child, SearchMode.FindOfNext, items);
            return this.AddChild(child, insertPosition, items);
        }
    }
}
