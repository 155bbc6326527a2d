using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// A trie which also allows unbounded multiple items with the same key.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class MultiTernaryTree<T> where T : class
    {
        /// <summary>
        /// None of the Trie implementations we've found really did what we want. So we created our own.
        /// </summary>
        /// <param name="caseSensitive">Whether or not this tree should be case sensitive</param>
        public MultiTernaryTree( bool caseSensitive )
        {
            this._caseSensitive = caseSensitive;
        }

        #region Getters

        /// <summary>
        /// Indexer form of GetValues; returns null, not an empty sequence, when the key is absent.
        /// </summary>
        public IEnumerable<T> this[string key]
        {
            get { return this.GetValues( key ); }
        }

        /// <summary>
        /// Exact-key lookup. Returns the stored set for the key, or null when no item was ever
        /// inserted under it. The key must be non-empty: an empty key reads index 0 and throws once
        /// the tree has a root.
        /// </summary>
        public IEnumerable<T> GetValues( string key )
        {
            key = NormalizeKey( key );
            MultiTernarySearchNode<T> curNode = this._rootNode;

            int curCharIndex = 0;
            while (curNode != null)
            {
                // Standard ternary search: lower characters go left, higher go right, and only an
                // equal match consumes a character.
                if (key[curCharIndex] < curNode.SplitChar)
                {
                    curNode = curNode.LowChild;
                }
                else if (key[curCharIndex] == curNode.SplitChar)
                {
                    ++curCharIndex;
                    if (curCharIndex == key.Length)
                    {
                        // the end-of-key leaf is the lowest node of the equal child's subtree
                        curNode = curNode.EqualChild;
                        // Keys end with a '\0' node, and '\0' sorts below every other char, so the
                        // terminator is reached by walking low children from the equal child. For
                        // example, with "ab" and "abc" both inserted, the equal child of 'b' holds
                        // 'c' with a '\0' low child.
                        while (curNode != null && !curNode.IsLeaf)
                        {
                            curNode = curNode.LowChild;
                        }
                        // Null here means "ab" was only a prefix of stored keys, so no item was
                        // inserted under that exact key.
                        return curNode != null ? curNode.ItemsStored : null;
                    }

                    curNode = curNode.EqualChild;
                }
                else
                {
                    curNode = curNode.HighChild;
                }
            }

            // No items to return
            return null;
        }

        /// <summary>
        /// Case-insensitive trees lower-case every key on both insert and lookup, so both sides
        /// always compare the same way. ToLower uses the current culture.
        /// </summary>
        private string NormalizeKey( string toNorm )
        {
            if (!this._caseSensitive && toNorm != null)
            {
                toNorm = toNorm.ToLower();
            }

            return toNorm;
        }

        /// <summary>
        /// Every stored item across all keys. The result is a fresh list, so later inserts do not
        /// show up in it.
        /// </summary>
        public IEnumerable<T> Values
        {
            get
            {
                return GetAllItemsUnderNode( this._rootNode );
            }
        }

        #endregion // Getters

        #region GetPrefixMatches

        /// <summary>
        /// Walks down to the node where the prefix ends and then returns everything beneath it. An
        /// empty prefix returns all items. A null prefix throws on prefix.Length.
        /// </summary>
        public IEnumerable<T> GetPrefixMatches( string prefix )
        {
            prefix = NormalizeKey( prefix );

            MultiTernarySearchNode<T> curNode = this._rootNode;

            int curCharIndex = 0;
            while (curNode != null && curCharIndex < prefix.Length)
            {
                if (prefix[curCharIndex] < curNode.SplitChar)
                {
                    curNode = curNode.LowChild;
                }
                else if (prefix[curCharIndex] == curNode.SplitChar)
                {
                    ++curCharIndex;

                    curNode = curNode.EqualChild;
                }
                else
                {
                    curNode = curNode.HighChild;
                }
            }

            // When curNode is null, the prefix matched nothing and an empty list is returned.
            return GetAllItemsUnderNode( curNode );
        }

        /// <summary>
        /// Iterative depth-first walk with an explicit stack, so deep trees do not recurse. Low is
        /// pushed last so it pops first. Output order is not strictly sorted, because a leaf's
        /// items are added before its low subtree is visited.
        /// </summary>
        private IList<T> GetAllItemsUnderNode( MultiTernarySearchNode<T> node )
        {
            List<T> itemsToReturn = new List<T>();

            if (node == null)
            {
                return itemsToReturn;
            }

            Stack<MultiTernarySearchNode<T>> nodesToProcess = new Stack<MultiTernarySearchNode<T>>();
            nodesToProcess.Push( node );
            while (nodesToProcess.Count > 0)
            {
                node = nodesToProcess.Pop();
                if (node.HighChild != null)
                {
                    nodesToProcess.Push( node.HighChild );
                }
                if (node.EqualChild != null)
                {
                    nodesToProcess.Push( node.EqualChild );
                }
                if (node.IsLeaf)
                {
                    // Only '\0' leaves hold items. Calling ItemsStored on any other node throws.
                    itemsToReturn.AddRange( node.ItemsStored );
                }
                if (node.LowChild != null)
                {
                    nodesToProcess.Push( node.LowChild );
                }
            }

            return itemsToReturn;
        }

        #endregion // GetPrefixMatches

        #region Modifiers

        /// <summary>
        /// True only if at least one item was inserted under exactly this key. A prefix-only path
        /// does not count.
        /// </summary>
        public bool ContainsKey( string key )
        {
            return (this.GetValues( key ) != null);
        }

        /// <summary>
        /// Drops every node at once. The case-sensitivity setting is kept.
        /// </summary>
        public void ClearTree()
        {
            this._rootNode = null;
        }

        #endregion // Modifiers

        #region Inserter

        /// <summary>
        /// Items under the same key are stored in a HashSet. Inserting the same reference twice
        /// under one key keeps a single copy, but distinct items accumulate without limit.
        /// </summary>
        public void Insert( string key, T value )
        {
            this._rootNode = InsertImpl( this._rootNode, value, NormalizeKey( key ) );
        }

        /// <summary>
        /// Inserts a value into the trie under the remaining characters of its key.
        /// </summary>
        /// <param name="curNode">The current node (a leaf or non-leaf)</param>
        /// <param name="toInsert">The value to insert</param>
        /// <param name="keyStr">The remaining characters of the key</param>
        /// <returns>The node to add the next character from the previous node</returns>
        private MultiTernarySearchNode<T> InsertImpl( MultiTernarySearchNode<T> curNode, T toInsert, string keyStr )
        {
            // An exhausted key maps to '\0', which becomes the terminator leaf that stores the
            // items. Because of this, a null or empty key stores its items in a root-level '\0'
            // leaf. A key that itself contains '\0' ends early at that character.
            char curChar = (string.IsNullOrEmpty( keyStr ) ? '\0' : keyStr[0]);

            if (curNode == null)
            {
                // A new node takes the character being inserted, so the equal branch below is
                // always taken right after creation.
                curNode = new MultiTernarySearchNode<T>( curChar );
            }

            if (curChar < curNode.SplitChar)
            {
                // add the current character to the left or right branch of the ternary tree
                curNode.LowChild = InsertImpl( curNode.LowChild, toInsert, keyStr );
            }
            else if (curChar == curNode.SplitChar)
            {
                // SplitChar '\0' is the end-of-key marker, and IsLeaf relies on this same test.
                if (curChar == '\0')
                {
                    // this node is a leaf (we reached the end of the key)
                    // pass toInsert to the leaf, which will store it 
                    curNode.ItemsStored.Add( toInsert );
                }
                else
                {
                    //going to the next character is the same as going into the equal child
                    curNode.EqualChild = InsertImpl( curNode.EqualChild, toInsert, keyStr.Substring( 1 ) );
                }
            }
            else
            {
                // The full key is passed on unchanged, because only an equal match consumes a
                // character.
                curNode.HighChild = InsertImpl( curNode.HighChild, toInsert, keyStr );
            }

            // return the node back to the caller -- this is how recursion (and the modification of tree nodes) works
            return curNode;
        }

        #endregion // Inserter

        private MultiTernarySearchNode<T> _rootNode;
        private readonly bool _caseSensitive;

        /// <summary>
        /// Ternary search node. A node whose SplitChar is '\0' is the leaf that holds the items for
        /// one full key.
        /// </summary>
        internal class MultiTernarySearchNode<V>
        {
            internal MultiTernarySearchNode( char c )
            {
                SplitChar = c;
            }

            internal char SplitChar
            {
                get;
                private set;
            }

            internal MultiTernarySearchNode<V> LowChild
            {
                get;
                set;
            }

            internal MultiTernarySearchNode<V> HighChild
            {
                get;
                set;
            }

            internal MultiTernarySearchNode<V> EqualChild
            {
                get;
                set;
            }

            internal bool IsLeaf
            {
                get
                {
                    return SplitChar == '\0';
                }
            }

            internal HashSet<V> ItemsStored
            {
                get
                {
                    if (!IsLeaf)
                    {
                        throw new InvalidOperationException( "Tried to query the item of a non-leaf node" );
                    }
                    return this._itemsStored;
                }
                set
                {
                    this._itemsStored = value;
                }
            }

            /// <summary>
            /// Allocated for every node, including non-leaves, where it is never reached through
            /// the getter.
            /// </summary>
            private HashSet<V> _itemsStored = new HashSet<V>();
        }
    }
}
