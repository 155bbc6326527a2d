using System;
using System.Collections;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Interactivity;

using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// <p>
    /// Utility class to synchronize a view's <see cref="Selector.SelectedItem"/> with a view model without
    /// breaking the MVVM paradigm.
    /// </p>
    /// </summary>
    /// <seealso cref="SharedSelectionBehavior"/>
    public class ValidatedSelectionSynchronizationBehavior :
        Behavior<Selector>
    {
        #region Dependency properties
        #region ValidItemsProperty / ValidItems
        /// <summary>
        /// Dependency property for storing the <see cref="ValidItems"/>;
        /// this enables animation, styling, binding, etc.
        /// </summary>
        public static readonly DependencyProperty ValidItemsProperty =
            DependencyProperty.Register(
                nameof(ValidItems),
                typeof(IEnumerable),
                typeof(ValidatedSelectionSynchronizationBehavior));

        /// <summary>
        /// The items that are considered valid selections.
        /// </summary>
        public IEnumerable ValidItems
        {
            get
            {
                return (IEnumerable)GetValue(ValidItemsProperty);
            }
            set
            {
                SetValue(ValidItemsProperty, value);
            }
        }
        #endregion

        #region ValidatedSelectionProperty / ValidatedSelection
        /// <summary>
        /// Dependency property for storing the <see cref="ValidatedSelection"/>;
        /// this enables animation, styling, binding, etc.
        /// </summary>
        public static readonly DependencyProperty ValidatedSelectionProperty =
            DependencyProperty.Register(
                nameof(ValidatedSelection),
                typeof(object),
                typeof(ValidatedSelectionSynchronizationBehavior),
                new FrameworkPropertyMetadata(
                    null,
                    FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                    (d, e) => ((ValidatedSelectionSynchronizationBehavior)d)
                    .OnValidatedSelectionChanged(e)));

        /// <summary>
        /// The selection mirroring the <see cref="Selector.SelectedItem"/>, only if it is a valid item
        /// (i.e., if <see cref="ValidItems"/> contains the new <see cref="Selector.SelectedItem"/>).
        /// </summary>
        public object ValidatedSelection
        {
            get
            {
                return GetValue(ValidatedSelectionProperty);
            }
            set
            {
                SetValue(ValidatedSelectionProperty, value);
            }
        }
        #endregion
        #endregion

        #region Overrides of Behavior<Selector>
        /// <inheritdoc />
        protected override void OnAttached()
        {
            base.OnAttached();
            // The view model's value is pushed into the selector before the handler is hooked, so
            // this initial assignment is not echoed back into ValidatedSelection.
            AssociatedObject.SelectedItem = ValidatedSelection;
            AssociatedObject.SelectionChanged += OnSelectorSelectionChanged;
            ((INotifyCollectionChanged)AssociatedObject.Items).CollectionChanged += OnSelectorItemsChanged;
        }

        /// <inheritdoc />
        protected override void OnDetaching()
        {
            base.OnDetaching();
            AssociatedObject.SelectionChanged -= OnSelectorSelectionChanged;
            ((INotifyCollectionChanged)AssociatedObject.Items).CollectionChanged -= OnSelectorItemsChanged;
        }
        #endregion

        #region Selection Change Handlers


        /// <summary>
        /// Only a selection found in ValidItems reaches the view model; a null selection or one
        /// outside ValidItems leaves ValidatedSelection unchanged, so the view model keeps its last
        /// valid item.
        /// </summary>
        private void OnSelectorSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var selected = AssociatedObject.SelectedItem;

            // A null ValidItems rejects every selection; Contains uses the items' own equality, so
            // an equal but distinct instance also counts as valid.
            if (ValidItems == null || selected == null ||
                !ValidItems.Cast<object>().Contains(selected)) return;

            ValidatedSelection = selected;
        }

        /// <summary>
        /// Adding, removing or resetting items can clear or move the selector's selection, so the
        /// validated value is reapplied after every change to Items.
        /// </summary>
        private void OnSelectorItemsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Collection changes can still arrive while the behavior is detached, when
            // AssociatedObject is null.
            if (AssociatedObject != null)
            {
                AssociatedObject.SelectedItem = ValidatedSelection;
            }
        }


        /// <summary>
        /// Two-way binding writes from the view model land here; before OnAttached runs there is no
        /// selector, and OnAttached applies the value instead.
        /// </summary>
        private void OnValidatedSelectionChanged(DependencyPropertyChangedEventArgs e)
        {
            if (AssociatedObject != null)
            {
                // Setting SelectedItem raises SelectionChanged, which writes the same value back;
                // the write stops there because the value is unchanged.
                AssociatedObject.SelectedItem = ValidatedSelection;
            }
        }
        #endregion
    }
}
