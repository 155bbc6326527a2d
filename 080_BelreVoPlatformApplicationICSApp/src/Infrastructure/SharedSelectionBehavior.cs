using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Interactivity;

using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// Attachable behavior to another selector to bi-directionally select a shared instance to both. 
    /// </summary>
    /// <remarks>
    /// Selecting from the supplied selector will clear the selection to the current view and set the
    /// the property on this view's view model; in turn causing the opposing selector's selection cleared. 
    /// </remarks>
    public class SharedSelectionBehavior : Behavior<Selector>
    {
        #region Dependency properties
        #region Partner / Partner attached dependency property
        /// <summary>
        /// Dependency property for storing the <see cref="Partner"/>;
        /// this enables animation, styling, binding, etc.
        /// </summary>
        public static readonly DependencyProperty PartnerProperty =
            DependencyProperty.Register(
                nameof(Partner),
                typeof(Selector),
                typeof(SharedSelectionBehavior),
                new FrameworkPropertyMetadata(
                    (d, e) => ((SharedSelectionBehavior)d).OnPartnerChanged(e)));

        /// <summary>
        /// The opposing selector to maintain a shared selection scope.
        /// </summary>
        public Selector Partner
        {
            get
            {
                return (Selector)GetValue(PartnerProperty);
            }
            set
            {
                SetValue(PartnerProperty, value);
            }
        }
        #endregion

        #region SelectedItemProperty / SelectedItem
        /// <summary>
        /// Dependency property for storing the <see cref="SelectedItem"/>;
        /// this enables animation, styling, binding, etc.
        /// </summary>
        public static readonly DependencyProperty SelectedItemProperty =
            DependencyProperty.Register(
                nameof(SelectedItem),
                typeof(object),
                typeof(SharedSelectionBehavior),
                new FrameworkPropertyMetadata(
                    null,
                    FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                    (d, e) => ((SharedSelectionBehavior)d).OnSelectedItemChanged(e)));

        /// <summary>
        /// The current shared selected item.
        /// </summary>
        public object SelectedItem
        {
            get
            {
                return GetValue(SelectedItemProperty);
            }
            set
            {
                SetValue(SelectedItemProperty, value);
            }
        }
        #endregion
        #endregion

        #region Overrides of Behavior<Selector>
        /// <inheritdoc />
        protected override void OnAttached()
        {
            // The handler is hooked before the transfer, so the transfer's own selection changes
            // also pass through OnSelectorSelectionChanged.
            base.OnAttached();
            AssociatedObject.SelectionChanged += OnSelectorSelectionChanged;
            // Applies a SelectedItem bound before attach to whichever of the two selectors holds
            // it.
            TransferSelectionToSelectors();
        }

        /// <inheritdoc />
        protected override void OnDetaching()
        {
            base.OnDetaching();
            AssociatedObject.SelectionChanged -= OnSelectorSelectionChanged;
        }
        #endregion

        #region Event Handlers
        /// <summary>
        /// Transfers the <see cref="SelectedItem"/> to respective <see cref="Partner"/> and <see cref="Behavior{T}.AssociatedObject"/>.
        /// </summary>
        private void TransferSelectionToSelectors()
        {
            // SelectedItem is set to null on any selector whose Items do not contain the shared
            // item, so at most the owning list shows a selection.
            if (AssociatedObject != null)
            {
                // Only transfer to associated object if it contains the selected item.
                var selectableItem = SelectedItem != null && AssociatedObject.Items.Contains(SelectedItem);
                AssociatedObject.SelectedItem = selectableItem ? SelectedItem : null;
            }

            if (Partner != null)
            {
                // Only transfer to the partner object if it contains the selected item.
                var selectableItem = SelectedItem != null && Partner.Items.Contains(SelectedItem);
                Partner.SelectedItem = selectableItem ? SelectedItem : null;
            }
        }

        /// <summary>
        /// Change the <paramref name="sender"/> (which should be either the <see cref="Behavior{T}.AssociatedObject"/> or
        /// <see cref="Partner"/>) to the newly selected item and handle the <see cref="SelectedItem"/> changed event.
        /// </summary>
        /// <remarks>
        /// Because the value of <see cref="Selector.SelectedItem"/> does not get updated before
        /// <see cref="Selector.SelectionChanged"/>, this method sets the <see cref="SelectedItem"/> and simultaneously,
        /// through WPF binding, updates the <see cref="Selector.SelectedItem"/>.
        /// </remarks>
        private void OnSelectorSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Both the associated selector and Partner raise this handler, so the sender tells
            // which side the user changed.
            var selector = (Selector)sender;
            // With no Partner, the opposing selector is null when the change came from
            // AssociatedObject.
            var opposingSelector = (sender == AssociatedObject ? Partner : AssociatedObject);

            // Note: if nothing is selected, the view model is not updated.
            if (selector.SelectedItem == null)
                return;

            // Clearing the other side raises its SelectionChanged with a null selection, which
            // returns early above and so does not overwrite SelectedItem.
            if (opposingSelector != null)
            {
                opposingSelector.SelectedItem = null;
            }

            // Setting this runs OnSelectedItemChanged and then TransferSelectionToSelectors, which
            // keeps the selected side and clears the side lacking the item.
            SelectedItem = selector.SelectedItem;
        }

        /// <summary>
        /// The handler moves from the old partner to the new one, so a replaced partner no longer
        /// drives the shared selection.
        /// </summary>
        private void OnPartnerChanged(DependencyPropertyChangedEventArgs e)
        {
            var oldSelector = e.OldValue as Selector;
            var newSelector = e.NewValue as Selector;

            if (oldSelector != null)
            {
                oldSelector.SelectionChanged -= OnSelectorSelectionChanged;
            }

            // When Partner is set before attach, AssociatedObject is still null here and only the
            // partner gets the transfer below.
            if (newSelector != null)
            {
                newSelector.SelectionChanged += OnSelectorSelectionChanged;
            }

            // Remove the selection from one of the views if the newly found partner is selected.
            TransferSelectionToSelectors();
        }

        private void OnSelectedItemChanged(DependencyPropertyChangedEventArgs e)
        {
            // Remove the selection from one of the views upon new SelectedItem assignment.
            TransferSelectionToSelectors();
        }
        #endregion
    }
}
