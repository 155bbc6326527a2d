/*
 * Adapts an IWordLinkedItem to the active-object and linked-item interfaces.
 * GetLinkedItemSelections asks the given provider for the linked items in a Word selection and
 * wraps each item. The constructor reads each item's left and top positions once and caches them.
 * The ILinkedItemInfo members pass straight through to the wrapped item, and equality delegates to
 * the item's own IsSameAs. Name and Index throw NotSupportedException, so callers must not read
 * them.
 */
using BelreVo.Utilities.Office.Word.Interfaces;
using System;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.Word
{
    using Word = Microsoft.Office.Interop.Word;
    /// <summary>
    /// Represents a Worksheet Link object placed in the DMLinksInfo XML of a Word Document Custom XML Part
    /// </summary>
    public class WordLinkedItemSelection : IActiveObjectSelection,ILinkedItemInfo
    {
        readonly IWordLinkedItem _linkedItem;


        /// <summary>
        /// These are copies taken at construction, so a later move of the item is not reflected
        /// here.
        /// </summary>
        float _left;
        float _top;


        public WordLinkedItemSelection(IWordLinkedItem linkedItem)
        {
            try
            {
                // The item is stored before its positions are read. If reading a position throws,
                // the wrapper still holds the item, and Left and Top stay 0.
                _linkedItem = linkedItem;
                _left = linkedItem.LeftPosition;
                _top = linkedItem.TopPosition;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        public IWordLinkedItem GetLinkedItem
        {
            get { return _linkedItem; }
        }

        public static List<WordLinkedItemSelection> GetLinkedItemSelections(Word.Selection wordSelection, ILinkedItemProvider DMPresLink)
        {
            var linkedItemsWithLocations = new List<WordLinkedItemSelection>();

            try
            {
                // The cast succeeds only for a List of IWordLinkedItem. Any other collection type,
                // or a null result, returns an empty list.
                var linkedItems = DMPresLink.GetLinkedItems(wordSelection) as List<IWordLinkedItem>;
                if (linkedItems == null)
                    return linkedItemsWithLocations;

                if (linkedItems.Count == 0)
                    return linkedItemsWithLocations;

                foreach (var item in linkedItems)
                {
                    linkedItemsWithLocations.Add(new WordLinkedItemSelection(item));
                }
            }
            catch (Exception ex)
            {
                // A failure partway through the loop still returns the items wrapped so far.
                OfficeLogger.Error(ex);
            }

            return linkedItemsWithLocations;
        }

        public string Name
        {
            get { throw new NotSupportedException("WordLinkedItemSelection.Name is not used for comparison and therefore is not needed/implemented"); }
        }

        public float Left
        {
            get { return _left; }
        }

        public float Top
        {
            get { return _top; }
        }

        public ActiveObjectSelectionType Type
        {
            get { return ActiveObjectSelectionType.LinkedItem; }
        }

        public int Index
        {
            get { throw new NotSupportedException("WordLinkedItemSelection.Index is not used for comparison and therefore is not needed/implemented"); }
        }

        public bool IsSameAs(IActiveObjectSelection other)
        {
            var otherItem = other as WordLinkedItemSelection;
            if (otherItem == null)
                return false;

            // Matching relies entirely on the wrapped item's comparison; the cached positions play
            // no part.
            return _linkedItem.IsSameAs(otherItem._linkedItem);
        }

        public bool IsSameSelectedObject(IActiveObjectSelection other)
        {
            return IsSameAs(other);
        }

        public void Highlight(System.Drawing.Color color)
        {
            throw new NotImplementedException();
        }

        public void UnHighlight()
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// This is an explicit implementation because the public Type property already returns an
        /// ActiveObjectSelectionType. The string Type here comes from the wrapped item.
        /// </summary>
        string ILinkedItemInfo.Type
        {
            get { return _linkedItem.Type; }
        }

        string ILinkedItemInfo.SourceFile
        {
            get { return _linkedItem.SourceFile; }
        }

        string ILinkedItemInfo.SourceFilePath
        {
            get { return _linkedItem.SourceFilePath; }
        }

        string ILinkedItemInfo.LastUpdated
        {
            get { return _linkedItem.LastUpdated; }
        }

        string ILinkedItemInfo.WarningMsg
        {
            get { return _linkedItem.WarningMsg; }
        }

        /// <summary>
        /// Pairs a linked-item category with a display name. Both properties can be set only
        /// through the constructor.
        /// </summary>
        public class LinkedItemTypeInfo
        {
            public LinkedItemTypeInfo(LinkedItemCategory type, string name)
            {
                Name = name;
                Type = type;
            }

            public LinkedItemCategory Type { get; private set; }
            public string Name { get; private set; }
        }
    }

}
