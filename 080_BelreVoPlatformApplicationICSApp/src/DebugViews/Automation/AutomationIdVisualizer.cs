using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;

#pragma warning disable SA1201 // Elements must appear in the correct order
namespace BelreVo.Platform.Application.ICS.Application.DebugViews.Automation
{
    /// <summary>
    /// Provides the ability to attach to an application and view automation IDs as text displayed onscreen.
    /// </summary>
    /// <remarks>
    /// This feature is intended as a debugging and diagnostics aid. It must be "attached" to any 
    /// <see cref="Window" /> whose automation IDs should be viewed.
    /// </remarks>
    public static class AutomationIdVisualizer
    {
        private static bool _isInitialized;
        private static bool _isAttached;

        private static AutomationIdPresenter _presenter;

        /// <summary>
        /// Attaches or detaches the Automation ID visualizer.
        /// </summary>
        public static void Toggle()
        {
            // Toggling flips the state first, so the later branches read the new value.
            _isAttached = !_isAttached;

            // The class handler and presenter are created once, on the first attach; later
            // detaches keep the handler registered, and OnMouseEnter still updates the presenter
            // while hidden.
            if (_isAttached && !_isInitialized)
            {
                EventManager.RegisterClassHandler(typeof(UIElement), UIElement.MouseEnterEvent, new MouseEventHandler(OnMouseEnter));
                _presenter = new AutomationIdPresenter();

                _isInitialized = true;
            }

            if (_isAttached)
            {
                // The target is refreshed before showing, so the element already under the mouse
                // is highlighted without waiting for a mouse-enter.
                _presenter.Update(Mouse.DirectlyOver);
                _presenter.Show();
            }
            else
            {
                _presenter.Hide();
            }
        }

        private static void OnMouseEnter(object sender, MouseEventArgs e)
        {
            // MouseEnter is raised on every UIElement entered, so the presenter re-resolves from
            // whatever element is directly over the mouse.
            _presenter.Update(Mouse.DirectlyOver);
        }
    }

    /// <summary>
    /// Holds one highlight adorner and one popup for the current tagged element; only one element
    /// is presented at a time.
    /// </summary>
    internal class AutomationIdPresenter
    {
        private bool _isEnabled;

        private Popup _popup;
        private TextBlock _popupContent;
        private HighlightAdorner _currentAdorner;
        private FrameworkElement _target;

        public AutomationIdPresenter()
        {
            _popupContent = new TextBlock();
            Border border = new Border
            {
                Padding = new Thickness(6),
                Child = _popupContent
            };
            _popup = new Popup
            {
                Placement = PlacementMode.Left,
                Child = border
            };
        }

        public void Show()
        {
            // Show and Hide are idempotent, so repeated calls do not re-add or re-remove the
            // adorner.
            if (_isEnabled)
            {
                return;
            }

            _isEnabled = true;
            Present(_target);
        }

        public void Hide()
        {
            if (!_isEnabled)
            {
                return;
            }

            _isEnabled = false;
            Present(null);
        }

        /// <summary>
        /// Update the target (if the <see cref="AutomationIdPresenter" /> not "enabled" so that it can
        /// be presented later, when it gets shown.
        /// </summary>
        public void Update(IInputElement target)
        {
            var newTarget = FindAutomationTarget(target);
            // When hidden, only the target is remembered; Show presents it later.
            if (newTarget != _target)
            {
                if (_isEnabled)
                {
                    Present(newTarget);
                }
                else
                {
                    _target = newTarget;
                }
            }
        }

        /// <summary>
        /// Find the first <see cref="FrameworkElement" /> that has a string <see cref="FrameworkElement.Tag" />.
        /// </summary>
        /// <remarks>
        /// Recursively goes iterates through the "ancestors" of <paramref name="target" /> -- by checking
        /// the Logical Tree and then the Visual Tree if there isn't a Logical Parent -- looking for
        /// <see cref="FrameworkElement" />s with a string <see cref="FrameworkElement.Tag" />.
        /// </remarks>
        /// <param name="target">Must be an element in a Visual Tree</param>
        /// <returns>The closest ancestor of <paramref name="target" /> with a string <see cref="FrameworkElement.Tag" />.</returns>
        private FrameworkElement FindAutomationTarget(IInputElement target)
        {
            // Returns null when no ancestor, including the element itself, has a string Tag.
            return this.WalkAncestors(target as DependencyObject)
                       .OfType<FrameworkElement>()
                       .FirstOrDefault(e => e.Tag is string);
        }

        private void Present(FrameworkElement target)
        {
            // The old adorner is removed from the old target's layer before the fields are
            // cleared, since the layer lookup needs the old target.
            if (_target != null && _currentAdorner != null)
            {
                var layer = AdornerLayer.GetAdornerLayer(_target);
                if (layer != null)
                {
                    layer.Remove(_currentAdorner);
                }
            }

            _target = null;
            _currentAdorner = null;
            _popup.IsOpen = false;

            if (target != null)
            {
                _target = target;

                _currentAdorner = new HighlightAdorner(target);
                _popupContent.Text = GetAutomationIdPath(target);

                _popup.PlacementTarget = target;
                _popup.IsOpen = true;

                // With no adorner layer above the target, the popup still opens but no highlight
                // is drawn.
                var layer = AdornerLayer.GetAdornerLayer(target);
                if (layer != null)
                {
                    layer.Add(_currentAdorner);
                }
            }
        }

        private string GetAutomationIdPath(FrameworkElement target)
        {
            var identifiers = new List<string>();
            // Collects tags from the target up to the root, innermost first.
            foreach (var v in this.WalkAncestors(target).OfType<FrameworkElement>())
            {
                string path = v.Tag as string;
                if (path != null)
                {
                    identifiers.Add(path);
                }
            }

            var sb = new StringBuilder();
            for (int i = 0; i < identifiers.Count; ++i)
            {
                // Output runs outermost to innermost, indented four spaces per level: tags A
                // (root), B, C (target) give "A", "    B", "        C".
                sb.Append(new String(' ', i * 4));
                sb.Append(identifiers[identifiers.Count - i - 1]);

                if (i < identifiers.Count - 1)
                {
                    sb.Append("\r\n");
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Walks the Visual Tree and Logical Tree of a <see cref="DependencyObject" />, starting
        /// at <paramref name="d" /> until a parent node can no longer be found.
        /// </summary>
        /// <remarks>
        /// The <see cref="LogicalTreeHelper" /> is checked first as it is technically higher level,
        /// followed by the <see cref="VisualTreeHelper" />.
        /// </remarks>
        /// <param name="d">The <see cref="DependencyObject" /> to search in.</param>
        /// <returns>An <see cref="IEnumerable{T}" />.</returns>
        private IEnumerable<DependencyObject> WalkAncestors(DependencyObject d)
        {
            while (d != null)
            {
                yield return d;
                // The logical parent wins when both exist; the visual parent is the fallback.
                d = LogicalTreeHelper.GetParent(d) ?? VisualTreeHelper.GetParent(d);
            }
        }
    }

    internal class HighlightAdorner : Adorner
    {
        private static readonly double BorderThickness = 2;
        private static readonly Color BorderColor = Colors.Black;
        private static readonly Color HighlightColor = Color.FromArgb(0x66, 0xff, 0xff, 0x00);

        public HighlightAdorner(FrameworkElement target) : base(target)
        {
            // Not hit-testable, so the highlight does not take mouse input from the element
            // underneath.
            this.IsHitTestVisible = false;
        }

        protected override void OnRender(DrawingContext dc)
        {
            var bounds = new Rect(this.AdornedElement.RenderSize);

            var fillBrush = new SolidColorBrush(HighlightColor);
            var outlinePen = new Pen(new SolidColorBrush(BorderColor), BorderThickness);

            dc.DrawRectangle(fillBrush, outlinePen, bounds);
        }
    }
}
#pragma warning restore SA1201 // Elements must appear in the correct order
