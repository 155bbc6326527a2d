/*
 * Abstract base for tree nodes that live inside a chartlist. It holds the model item, resolves the
 * parent as a ChartlistInternalHierarchy, and walks up through that parent to find the owning
 * chartlist, which decides writability and drop compatibility.
 */
using System;
using System.Windows;
using BelreVo.Platform.Application.ICS.Core;

using BelreVo.Platform.Application.ICS.Model.Documents;


namespace BelreVo.Platform.Application.ICS.Application.ChartlistEditor
{
    using PanesDotChartsPane = Panes.ChartsPane;

    internal abstract class ChartlistInternalItemViewModel : PanesDotChartsPane.TreeViewItemViewModel
    {

        protected readonly ChartlistInternalItem _item;

        #region Public Properties

        public override bool IsWritable
        {
            get
            {
                // Writability is not stored per node; it is read from the root chartlist each
                // time.
                return GetRootChartlist().IsWritable;
            }
        }

        public override bool IsDraggable
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Delegates upward through ItemParent, so the chain works only while every ancestor is a
        /// ChartlistInternalHierarchy.
        /// </summary>
        public OnlineChartlistViewModel GetRootChartlist()
        {
            return this.ItemParent.GetRootChartlist();
        }

        /// <summary>
        /// Throws InvalidOperationException instead of returning null when the parent is missing or
        /// not a hierarchy, so callers such as DeleteMyself and GetRootChartlist fail loudly.
        /// </summary>
        public ChartlistInternalHierarchy ItemParent
        {
            get
            {
                var myparent = this.Parent as ChartlistInternalHierarchy;
                if (myparent != null)
                    return myparent;

                throw new InvalidOperationException("Chartlist internal item has invalid parent");
            }
        }

        public ChartlistInternalItem Item
        {
            get { return _item; }
        }

        #endregion

        #region Constructors




        public ChartlistInternalItemViewModel(IServiceProvider services, ChartlistInternalItem item, PanesDotChartsPane.TreeViewItemViewModel parent, bool lazyLoad)
            : base(services, parent, lazyLoad)
        {
            if (item == null)
            {
                throw new ArgumentNullException("item");
            }
            _item = item;
        }
        #endregion


        /// <summary>
        /// Refuses a drop of the node onto itself, foreign item types, and items from another
        /// chartlist. For example, a group dragged onto a chart inside a group is refused, because
        /// that chart's parent is not the OnlineChartlistViewModel.
        /// </summary>
        public override bool AllowDropType(PanesDotChartsPane.TreeViewItemViewModel item)
        {
            if (item == this)
                return false;
            if (!(item is ChartlistInternalItemViewModel))
                return false;
            
            if (! (Parent is OnlineChartlistViewModel) &&  (item is ChartlistInternalGroupViewModel))
                return false; //Currently groups not alllowed to be nested.

            return GetRootChartlist() == (item as ChartlistInternalItemViewModel).GetRootChartlist();
        }

        protected void DeleteMyself()
        {
            ItemParent.DeleteElement(Item);
        }

    }
}
