/*
 * Forwards raising, adding and removing routed event handlers to UIElement or ContentElement, the
 * two types here that carry those methods, so callers can pass any DependencyObject. Any other
 * type throws InvalidOperationException, and so does null, because an is test on null is false.
 */
namespace BelreVo.Platform.Presentation
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Windows;

    /// <summary>
    /// This is a helper class to use RoutedEvent with the specified UIElement.
    /// </summary>
    internal static class RoutedEventHelper
    {
        /// <summary>
        /// Raises a specified routed event.
        /// </summary>
        /// <param name="target">The UIElement on which to raise the event.</param>
        /// <param name="args">The event data.</param>
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0", Justification = "The parameters are only used for internal calls and it is not feasible to check the parameter in all callers.")]
        internal static void RaiseEvent(DependencyObject target, RoutedEventArgs args)
        {
            // The UIElement test comes first; an object that is neither this nor a ContentElement
            // falls through to the throw.
            if (target is UIElement)
            {
                (target as UIElement).RaiseEvent(args);
            }
            else if (target is ContentElement)
            {
                (target as ContentElement).RaiseEvent(args);
            }
            else
            {
                // Reached for null as well as for DependencyObjects without routed event support.
                throw new InvalidOperationException("you can only use the RoutedEventHelper with types that support routed events");
            }
        }

        /// <summary>
        /// Attaches the handler to the element's own handler store, following the same type check
        /// and throw as RaiseEvent.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0", Justification = "The parameters are only used for internal calls and it is not feasible to check the parameter in all callers.")]
        internal static void AddHandler(DependencyObject element, RoutedEvent routedEvent, Delegate handler)
        {
            if (element is UIElement)
            {
                (element as UIElement).AddHandler(routedEvent, handler);
            }
            else if (element is ContentElement)
            {
                (element as ContentElement).AddHandler(routedEvent, handler);
            }
            else
            {
                throw new InvalidOperationException("you can only use the RoutedEventHelper with types that support routed events");
            }
        }

        /// <summary>
        /// Detaches a handler added through AddHandler; the element must be a UIElement or
        /// ContentElement, or this throws.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0", Justification = "The parameters are only used for internal calls and it is not feasible to check the parameter in all callers.")]
        internal static void RemoveHandler(DependencyObject element, RoutedEvent routedEvent, Delegate handler)
        {
            if (element is UIElement)
            {
                (element as UIElement).RemoveHandler(routedEvent, handler);
            }
            else if (element is ContentElement)
            {
                (element as ContentElement).RemoveHandler(routedEvent, handler);
            }
            else
            {
                throw new InvalidOperationException("you can only use the RoutedEventHelper with types that support routed events");
            }
        }
    }
}
