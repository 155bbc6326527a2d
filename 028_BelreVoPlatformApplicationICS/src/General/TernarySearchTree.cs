using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Data structure for representing a ternary search tree
    /// </summary>
    /// <typeparam name="T">Type of the contents of the nodes</typeparam>
    public class TernarySearchTree<T>
    {
        private readonly bool _caseSensitive;

        /// <summary>
        /// Null until the first Insert; an empty tree makes every lookup miss.
        /// </summary>
        private TernarySearchNode<T> _rootNode;

        public T this[ String key ]
        {
            get
            {
                return GetValue( key );
            }
            set
            {
                Insert( key, value );
            }
        }

        /// <summary>
        /// Removes a value from the tree
        /// </summary>
        /// <param name="key">The key of the value to remove</param>
        /// <returns>true if the value is removed, false if not found</returns>
        public bool Remove(String key)
        {
            // Walks down the path while recording each visited node, then prunes upward using the
            // stack. A key that does not match throws IndexOutOfRangeException on an empty tree,
            // and an empty key throws too.
            TernarySearchNode<T> node = _rootNode;
            Stack<TernarySearchNode<T>> parents = new Stack<TernarySearchNode<T>>();
            parents.Push( node );

            // Go N nodes deep until we start popping them off the stack
            int curIndex = 0;
            // The key is normalized the same way as on insert.
            key = Normalize( key );
            while( node != null )
            {
                if(key[curIndex] < node.SplitChar)
                {
                    node = node.LowChild;
                }
                else if (key[curIndex] == node.SplitChar)
                {
                    ++curIndex;
                    if (curIndex == key.Length)
                    {
                        // If the leaf node doesn't have a value to remove, then
                        // the key exists in the tree inside a word, and should not be removed.
                        if (!node.IsLeaf)
                        {
                            return false;
                        }
                        node.ClearItem();
                        parents.Push(node);
                        break;
                    }
                    node = node.EqualChild;
                }
                else
                {
                    node = node.HighChild;
                }
                // Null children are pushed as well; the pruning loop skips them.
                parents.Push(node);
            }

            if (node == null)
            {
                return false;
            }

            // Pop it off, and try harder next time
            while (parents.Any())
            {
                // A child is dropped only if it has no children and holds no value, so pruning
                // stops where another word still uses the path.
                node = parents.Pop();

                if (node != null)
                {
                    // If there are no children the split node should be removed
                    if (node.LowChild != null && !node.LowChild.HasChildren && !node.LowChild.IsLeaf)
                    {
                        node.LowChild = null;
                    }

                    if (node.EqualChild != null && !node.EqualChild.HasChildren && !node.EqualChild.IsLeaf)
                    {
                        node.EqualChild = null;
                    }

                    if (node.HighChild != null && !node.HighChild.HasChildren && !node.HighChild.IsLeaf)
                    {
                        node.HighChild = null;
                    }
                }
            }

            // Successfully removed
            return true;
        }

        /// <summary>
        /// Gets the value for a given key from the tree. The key must be an exact match.
        /// </summary>
        /// <param name="key">A string representing the key to retrieve a value from the tree</param>
        /// <returns>The value for this key</returns>
        public T GetValue( String key )
        {
            return GetValue( key, 0, key.Length, true );
        }

        /// <summary>
        /// Gets the value for a given key from the tree. The key must exactly match part of the given string.
        /// </summary>
        /// <param name="key">The full string to retrieve a value from. This string will contain the key at
        /// the range specified by startInd and endInd.</param>
        /// <param name="keyStart">The index of the start of the key within the string</param>
        /// <param name="keyEnd">The index of the end of the key within the string. </param>
        /// <param name="normalize">True if this should queue a normalize request, or false to handle queueing
        /// one outside of this function. </param>
        /// <returns>The value for this key</returns>
        public T GetValue( String key, int keyStart, int keyEnd, bool normalize )
        {
            // Pre-condition checking
            if ( null == key )
            {
                throw new ArgumentNullException( "key" );
            }

            // Empty keys are rejected because a lookup needs at least one character to pick a
            // node.
            if ( String.Empty == key )
            {
                throw new ArgumentException( "Key cannot be an empty string" );
            }

            // Make the string uniform based on whether or not this is case insensitive
            if ( normalize )
            {
                key = Normalize( key );
            }

            // keyStart and keyEnd select a substring of key, so a key embedded in a longer string
            // can be looked up without copying it.
            TernarySearchNode<T> curNode = GetNodeAtPrefix( key, keyStart, keyEnd );

            if ( curNode != null &&
                curNode.IsLeaf )
            {
                // Got it.
                return curNode.ItemStored;
            }
            else
            {
                throw new KeyNotFoundException( "Key was not present in the tree" );
            }
        }

        /// <summary>
        /// Attempts to get the value from the tree without throwing an exception if it is not present
        /// </summary>
        /// <param name="key">The key to retrieve a value from the tree</param>
        /// <param name="value">The value to return, or the null value for the type.</param>
        /// <returns>True if the key is matched, false if it is not.</returns>
        public bool TryGetValue( String key, ref T value )
        {
            // Pre-condition checking
            if ( null == key )
            {
                throw new ArgumentNullException( "key" );
            }

            if ( String.Empty == key )
            {
                throw new ArgumentException( "Key cannot be an empty string" );
            }

            key = Normalize( key );

            TernarySearchNode<T> curNode = GetNodeAtPrefix( key, 0, key.Length );

            if ( curNode != null &&
                curNode.IsLeaf )
            {
                value = curNode.ItemStored;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Tries to get the best matching value for the given key. The key can match a substring of the given key.
        /// </summary>
        /// <param name="key">The key to look up in the tree</param>
        /// <param name="lengthOfKeyMatched">The length of the key that was matched, if it is matched</param>
        /// <param name="bestMatch">The best matching value in the tree</param>
        /// <returns>True if there is a best match for the key, false if not</returns>
        public bool TryGetBestMatchingValue( String key, int keyStart, int keyEnd, bool normalize, out int lengthOfKeyMatched, ref T bestMatch)
        {
            // No null check happens here; the key is normalized only if the normalize argument
            // says so. The match length counts only characters from keyStart onward.
            if ( normalize )
            {
                key = Normalize( key );
            }
            TernarySearchNode<T> curNode = GetNodeAtPrefix( key, keyStart, keyEnd, ref bestMatch, out lengthOfKeyMatched );

            if( lengthOfKeyMatched > 0 )
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Attempts to get the best possible match for a given key from the tree.
        /// </summary>
        /// <param name="key">The key to look up</param>
        /// <param name="bestMatch">The best match for the key, or the null value for T</param>
        /// <returns>True if there is a best match in the tree, false otherwise.</returns>
        public bool TryGetBestMatchingValue( String key, ref T bestMatch )
        {
            int notNeeded = 0;
            // Normalization is turned off here, so in a case-insensitive tree the caller must pass
            // a lower-case key.
            return TryGetBestMatchingValue( key, 0, key.Length, false, out notNeeded, ref bestMatch );
        }

        /// <summary>
        /// gets the list of all contents in the tree
        /// </summary>
        public IEnumerable<T> Values
        {
            get { return GetAllItemsUnderNode( _rootNode ); }
        }

        /// <summary>
        /// Gets a list of all words that are valid, given a specific prefix
        /// </summary>
        public IEnumerable<T> GetPrefixMatches( string prefix )
        {
            prefix = Normalize( prefix );
            // Returns the values of every word that starts with the prefix, the prefix itself
            // included; an unknown prefix gives an empty list.
            if ( prefix.Length == 0 )
            {
                return GetAllItemsUnderNode( _rootNode );
            }
            TernarySearchNode<T> prefixNode = GetNodeAtPrefix( prefix, 0, prefix.Length );
            if ( prefixNode == null )
            {
                return new List<T>( );
            }
            IList<T> matches = GetAllItemsUnderNode( prefixNode.EqualChild );
            if ( prefixNode.IsLeaf )
            {
                matches.Insert( 0, prefixNode.ItemStored );
            }
            return matches;
        }

        private TernarySearchNode<T> GetNodeAtPrefix( String prefix, int startInd, int endInd )
        {
            T item = default( T );
            int length = 0;

            return GetNodeAtPrefix( prefix, startInd, endInd, ref item, out length);
        }

        private TernarySearchNode<T> GetNodeAtPrefix( String prefix, int startInd, int endInd,
            ref T bestMatch, out int lengthOfMatchedKey)
        {
            TernarySearchNode<T> curNode = _rootNode;

            int curIndex = startInd;

            lengthOfMatchedKey = 0;

            while ( curNode != null &&
                    curIndex < endInd )
            {
                if ( prefix[curIndex] < curNode.SplitChar )
                {
                    curNode = curNode.LowChild;
                }
                else if ( prefix[curIndex] == curNode.SplitChar )
                {
                    // Each stored value passed on the way down is remembered, so the longest word
                    // that is a prefix of the input ends up in bestMatch. For example, with "ab"
                    // stored and input "abc", the match length is 2.
                    if ( curNode.IsLeaf )
                    {
                        bestMatch = curNode.ItemStored;
                        lengthOfMatchedKey = curIndex - startInd + 1;
                    }
                    ++curIndex;
                    if ( curIndex == endInd )
                    {
                        // Breaking out on the last character leaves curNode at that character's
                        // node instead of its EqualChild, so a prefix lookup returns the node
                        // where the prefix ends.
                        break;
                    }
                    curNode = curNode.EqualChild;
                }
                else
                {
                    curNode = curNode.HighChild;
                }
            }

            if ( curNode != null &&
                curNode.IsLeaf )
            {
                bestMatch = curNode.ItemStored;
                // After the break, curIndex already points past the last character, so no +1 is
                // added here, unlike the in-loop case.
                lengthOfMatchedKey = curIndex - startInd;
            }

            return curNode;
        }

        private static IList<T> GetAllItemsUnderNode( TernarySearchNode<T> node )
        {
            IList<T> children = new List<T>( );
            if(node == null)
            {
                return children;
            }
            Stack<TernarySearchNode<T>> stack = new Stack<TernarySearchNode<T>>();
            stack.Push(node);
            while(stack.Count>0)
            {
                node = stack.Pop();
                // The children are pushed high, then equal, then low, so low subtrees are popped
                // first; values therefore come out in ascending key order.
                if(node.HighChild!=null)
                    stack.Push(node.HighChild);
                if(node.EqualChild!=null)
                    stack.Push(node.EqualChild);
                if ( node.IsLeaf )
                {
                    children.Add( node.ItemStored );
                }
                if(node.LowChild!=null)
                    stack.Push(node.LowChild);
            }
            return children;
        }

        /// <summary>
        /// Depending on if this tree is case sensitive or not, it will turn all strings into
        /// lower case to allow for this.
        /// </summary>
        /// <param name="toNorm">The value to normalize.</param>
        /// <returns>A normalized version of the argument given.</returns>
        public String Normalize( String toNorm )
        {
            if ( !_caseSensitive )
            {
                // ToLower uses the current culture, so lowercasing can differ between machines
                // with different culture settings.
                return toNorm.ToLower();
            }

            return toNorm;
        }

        public bool ContainsKey( String key )
        {
            T notHere = default( T );
            return TryGetValue( key, ref notHere );
        }

        public bool IsValidPrefix( String prefix, int startInd, int endInd, bool normalize )
        {
            if( normalize )
            {
                prefix = Normalize( prefix );
            }

            return GetNodeAtPrefix( prefix, startInd, endInd ) != null;
        }

        public bool IsValidPrefix( String prefix )
        {
            return IsValidPrefix( prefix, 0, prefix.Length, true );
        }

        /// <summary>
        /// Inserts a value into the tree
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        public void Insert( String key, T value )
        {
            if( String.IsNullOrEmpty( key ) )
            {
                throw new ArgumentNullException( "key" );
            }

            // The key is normalized once on insert, so lookups must normalize the same way to find
            // it.
            _rootNode = InsertImpl( _rootNode, value, Normalize( key ), 0 );
        }

        private static TernarySearchNode<T> InsertImpl( TernarySearchNode<T> curNode, T toInsert,
            String keyStr, int index)
        {
            // Each level handles one character; low and high moves keep the same index, and only
            // an equal match moves to the next character.
            Char curChar = keyStr[ index ];

            if( curNode == null )
            {
                // split on this character
                curNode = new TernarySearchNode<T>(curChar);
            }

            if ( curChar < curNode.SplitChar )
            {
                curNode.LowChild = InsertImpl( curNode.LowChild, toInsert, keyStr, index );
                return curNode;
            }
            else if( curChar == curNode.SplitChar )
            {
                if (index == keyStr.Length - 1)
                {
                    // Inserting a key that already exists overwrites its value.
                    curNode.ItemStored = toInsert;
                }
                else
                {
                    curNode.EqualChild = InsertImpl( curNode.EqualChild, toInsert,
                        keyStr, ++index );
                }
                return curNode;
            }
            else
            {
                curNode.HighChild = InsertImpl( curNode.HighChild, toInsert, keyStr, index );
                return curNode;
            }
        }

        public TernarySearchTree(bool caseSensitive)
        {
            _caseSensitive = caseSensitive;
        }

        public TernarySearchTree(bool caseSensitive, IDictionary<String, T> values)
            : this( caseSensitive )
        {
            foreach( KeyValuePair<String, T> kvp in values )
            {
                Insert( kvp.Key, kvp.Value );
            }
        }

        /// <summary>
        /// A node in the ternary search tree.
        /// </summary>
        /// <typeparam name="V">The value that is stored in the tree.</typeparam>
        internal class TernarySearchNode<V>
        {
            private bool _isLeaf;

            private V _itemStored;

            internal Char SplitChar { get; private set; }

            internal TernarySearchNode<V> LowChild { get; set; }

            internal TernarySearchNode<V> HighChild { get; set; }

            internal TernarySearchNode<V> EqualChild { get; set; }

            internal bool IsLeaf
            {
                get { return _isLeaf; }
            }

            internal bool HasChildren
            {
                get { return LowChild != null || HighChild != null || EqualChild != null; }
            }

            internal V ItemStored
            {
                get
                {
                    // Reading a node that holds no value throws, so callers check IsLeaf first.
                    if ( !IsLeaf )
                    {
                        throw new InvalidOperationException(
                            "Tried to query the item of a non-leaf node" );
                    }
                    return _itemStored;
                }
                set
                {
                    _itemStored = value;
                    // Any assignment, default values included, marks the node as holding a value;
                    // only ClearItem undoes it.
                    _isLeaf = true;
                }
            }

            internal void ClearItem()
            {
                _itemStored = default( V );
                _isLeaf = false;
            }

            internal TernarySearchNode( Char c )
            {
                SplitChar = c;
            }
        }
    }
}
