/*
 * Supplies the layout values an accordion template needs, each one derived by a binding from the
 * presenter's Accordion property. The bindings are built once in the constructor. Their sources
 * are the accordion's ExpandDirection, IsExpanded, ActualWidth and ActualHeight. Orientation,
 * ResizerDock, popup placement and popup offset come straight from the expand direction. The
 * resizer cursor and size, the item header dock, item rotation and popup size are computed from
 * the presenter's own Orientation, which is itself bound, so a change of expand direction cascades
 * through both levels. Template parts can bind to these values instead of converting the direction
 * themselves.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Shapes;
using System.Windows.Controls.Primitives;

namespace BelreVo.Platform.Presentation
{
    public class CollapsibleAccordionPresenter : Decorator
    {
        public CollapsibleAccordion Accordion
        {
            get { return (CollapsibleAccordion)GetValue(AccordionProperty); }
            set { SetValue(AccordionProperty, value); }
        }
        /// <summary>
        /// Root of every binding path below. Until it is set, the paths through it do not resolve,
        /// and Orientation keeps its default, Horizontal.
        /// </summary>
        private static readonly DependencyProperty AccordionProperty =
            DependencyProperty.Register("Accordion", typeof(CollapsibleAccordion),
            typeof(CollapsibleAccordionPresenter), new FrameworkPropertyMetadata(null));
        public Orientation Orientation
        {
            get { return (Orientation)GetValue(OrientationProperty); }
            set { SetValue(OrientationProperty, value); }
        }
        /// <summary>
        /// Derived from the expand direction and used as the input of most other bindings here.
        /// Down and Up give Horizontal; Left and Right give Vertical.
        /// </summary>
        public static readonly DependencyProperty OrientationProperty =
            DependencyProperty.Register("Orientation", typeof(Orientation),
            typeof(CollapsibleAccordionPresenter));
        public Dock ResizerDock
        {
            get { return (Dock)GetValue(ResizerDockProperty); }
            set { SetValue(ResizerDockProperty, value); }
        }
        public static readonly DependencyProperty ResizerDockProperty =
            DependencyProperty.Register("ResizerDock", typeof(Dock),
            typeof(CollapsibleAccordionPresenter));
        public Cursor ResizerCursor
        {
            get { return (Cursor)GetValue(ResizerCursorProperty); }
            set { SetValue(ResizerCursorProperty, value); }
        }
        public static readonly DependencyProperty ResizerCursorProperty =
            DependencyProperty.Register("ResizerCursor", typeof(Cursor),
            typeof(CollapsibleAccordionPresenter));
        public double ResizerWidth
        {
            get { return (double)GetValue(ResizerWidthProperty); }
            set { SetValue(ResizerWidthProperty, value); }
        }
        public static readonly DependencyProperty ResizerWidthProperty =
            DependencyProperty.Register("ResizerWidth", typeof(double),
            typeof(CollapsibleAccordionPresenter));
        public double ResizerHeight
        {
            get { return (double)GetValue(ResizerHeightProperty); }
            set { SetValue(ResizerHeightProperty, value); }
        }
        public static readonly DependencyProperty ResizerHeightProperty =
            DependencyProperty.Register("ResizerHeight", typeof(double),
            typeof(CollapsibleAccordionPresenter));
        public Dock ItemHeaderDock
        {
            get { return (Dock)GetValue(ItemHeaderDockProperty); }
            set { SetValue(ItemHeaderDockProperty, value); }
        }
        public static readonly DependencyProperty ItemHeaderDockProperty =
            DependencyProperty.Register("ItemHeaderDock", typeof(Dock),
            typeof(CollapsibleAccordionPresenter));
        public PlacementMode ItemPopupPlacement
        {
            get { return (PlacementMode)GetValue(ItemPopupPlacementProperty); }
            set { SetValue(ItemPopupPlacementProperty, value); }
        }
        public static readonly DependencyProperty ItemPopupPlacementProperty =
            DependencyProperty.Register("ItemPopupPlacement", typeof(PlacementMode),
            typeof(CollapsibleAccordionPresenter));
        public Point ItemPopupOffset
        {
            get { return (Point)GetValue(ItemPopupOffsetProperty); }
            set { SetValue(ItemPopupOffsetProperty, value); }
        }
        public static readonly DependencyProperty ItemPopupOffsetProperty =
            DependencyProperty.Register("ItemPopupOffset", typeof(Point),
            typeof(CollapsibleAccordionPresenter));
        public double ItemRotation
        {
            get { return (double)GetValue(ItemRotationProperty); }
            set { SetValue(ItemRotationProperty, value); }
        }
        public static readonly DependencyProperty ItemRotationProperty =
            DependencyProperty.Register("ItemRotation", typeof(double),
            typeof(CollapsibleAccordionPresenter));

        public double ItemPopupHeight
        {
            get { return (double)GetValue(ItemPopupHeightProperty); }
            set { SetValue(ItemPopupHeightProperty, value); }
        }
        public static readonly DependencyProperty ItemPopupHeightProperty =
            DependencyProperty.Register("ItemPopupHeight", typeof(double),
            typeof(CollapsibleAccordionPresenter));
        public double ItemPopupWidth
        {
            get { return (double)GetValue(ItemPopupWidthProperty); }
            set { SetValue(ItemPopupWidthProperty, value); }
        }
        public static readonly DependencyProperty ItemPopupWidthProperty =
            DependencyProperty.Register("ItemPopupWidth", typeof(double),
            typeof(CollapsibleAccordionPresenter));

        public CollapsibleAccordionPresenter()
        {
            // Every binding uses this presenter as its source, so the paths are read relative to
            // the presenter itself. The bindings are one-way, so assigning one of these properties
            // directly replaces its binding and stops further updates.
            Bind<ExpandDirection, Orientation>(OrientationProperty, "Accordion.ExpandDirection",
                ed => GetOrientation(ed));
            Bind<ExpandDirection, Dock>(ResizerDockProperty, "Accordion.ExpandDirection",
                ed => GetDock(ed));
            // A vertical strip is resized across its width, so it gets the west-east cursor. A
            // horizontal strip gets the north-south cursor.
            Bind<Orientation, Cursor>(ResizerCursorProperty, "Orientation",
                o => o == Orientation.Vertical ?  Cursors.SizeWE : Cursors.SizeNS);
            // The resizer is 8 units thick along the axis it resizes. NaN leaves the other
            // dimension to layout, as Auto does for Width and Height.
            Bind<Orientation, double>(ResizerWidthProperty, "Orientation",
                o => o == Orientation.Vertical ? 8.0 : Double.NaN);
            Bind<Orientation, double>(ResizerHeightProperty, "Orientation",
                o => o == Orientation.Horizontal ? 8.0 : Double.NaN);
            Bind<Orientation, Dock>(ItemHeaderDockProperty, "Orientation",
                o => o == Orientation.Vertical ? Dock.Top : Dock.Left);
            // The popup opens on the side the accordion expands toward. The offset then nudges it
            // for Up and Left only.
            Bind<ExpandDirection, PlacementMode>(ItemPopupPlacementProperty,
                "Accordion.ExpandDirection", ed => GetPlacementMode(ed));
            Bind<ExpandDirection, Point>(ItemPopupOffsetProperty,
                "Accordion.ExpandDirection", ed => GetPlacementOffset(ed));
            // The rotation depends on both orientation and expanded state, so it uses the
            // two-source overload and is recomputed when either one changes.
            Bind<Orientation, bool, double>(ItemRotationProperty,
                "Orientation", "Accordion.IsExpanded",
                (o, ie) => GetItemRotation(o, ie));
            // A horizontal accordion gives the popup its full rendered width and leaves the height
            // to layout. The height binding below does the reverse for a vertical accordion.
            Bind<Orientation, double, double>(ItemPopupWidthProperty,
                "Orientation", "Accordion.ActualWidth",
                (o, w) => o == Orientation.Horizontal ? w : Double.NaN);
            Bind<Orientation, double, double>(ItemPopupHeightProperty,
                "Orientation", "Accordion.ActualHeight",
                (o, h) => o == Orientation.Vertical ? h : Double.NaN);
        }
        private void Bind<I, O>(DependencyProperty dp, string path, Func<I, O> converter)
        {
            Binding binding = new Binding()
            {
                Source = this,
                Path = new PropertyPath(path),
                Converter = DelegateConverter.Create<I, O>(converter)
            };
            BindingOperations.SetBinding(this, dp, binding);
        }
        /// <summary>
        /// The converter gets the two sources in the order of the child bindings, so path0 feeds I0
        /// and path1 feeds I1. Swapping the paths would hand each delegate argument the wrong
        /// value.
        /// </summary>
        private void Bind<I0, I1, O>(DependencyProperty dp, string path0, string path1,
            Func<I0, I1, O> converter)
        {
            MultiBinding binding = new MultiBinding()
            {
                Bindings =
                {
                    new Binding()
                    {
                        Source = this,
                        Path = new PropertyPath(path0),
                    },
                    new Binding()
                    {
                        Source = this,
                        Path = new PropertyPath(path1),
                    }
                },
                Converter = DelegateConverter.Create<I0, I1, O>(converter)
            };
            BindingOperations.SetBinding(this, dp, binding);
        }
        /// <summary>
        /// Maps an expand direction to the axis the accordion strip lies along. An accordion that
        /// expands up or down runs horizontally; one that expands left or right runs vertically.
        /// </summary>
        private Orientation GetOrientation(ExpandDirection expandDirection)
        {
            switch (expandDirection)
            {
                case ExpandDirection.Down:
                case ExpandDirection.Up:
                {
                    return Orientation.Horizontal;
                }
                case ExpandDirection.Left:
                case ExpandDirection.Right:
                {
                    return Orientation.Vertical;
                }
                // ExpandDirection has only the four handled values, so this branch is reached only
                // for an undefined value cast into the enum.
                default:
                {
                    string message = "Invalid expand direction: " + expandDirection;
                    throw new NotSupportedException(message);
                }
            }
        }
        /// <summary>
        /// The resizer is docked on the side the accordion expands toward, which is the edge that
        /// moves when it is resized.
        /// </summary>
        private Dock GetDock(ExpandDirection expandDirection)
        {
            switch (expandDirection)
            {
                case ExpandDirection.Down:
                {
                    return Dock.Bottom;
                }
                case ExpandDirection.Up:
                {
                    return Dock.Top;
                }
                case ExpandDirection.Left:
                {
                    return Dock.Left;
                }
                case ExpandDirection.Right:
                {
                    return Dock.Right;
                }
                default:
                {
                    string message = "Invalid expand direction: " + expandDirection;
                    throw new NotSupportedException(message);
                }
            }
        }
        private PlacementMode GetPlacementMode(ExpandDirection expandDirection)
        {
            switch (expandDirection)
            {
                case ExpandDirection.Down:
                {
                    return PlacementMode.Bottom;
                }
                case ExpandDirection.Up:
                {
                    return PlacementMode.Top;
                }
                case ExpandDirection.Left:
                {
                    return PlacementMode.Left;
                }
                case ExpandDirection.Right:
                {
                    return PlacementMode.Right;
                }
                default:
                {
                    string message = "Invalid expand direction: " + expandDirection;
                    throw new NotSupportedException(message);
                }
            }
        }
        /// <summary>
        /// Down and Right need no shift. Up lifts the popup 8 units and Left moves it 8 units left,
        /// away from the accordion, matching the 8-unit resizer thickness used above.
        /// </summary>
        private Point GetPlacementOffset(ExpandDirection expandDirection)
        {
            switch (expandDirection)
            {
                case ExpandDirection.Down:
                {
                    return new Point(0.0, 0.0);
                }
                case ExpandDirection.Up:
                {
                    return new Point(0.0, -8.0);
                }
                case ExpandDirection.Left:
                {
                    return new Point(-8.0, 0.0);
                }
                case ExpandDirection.Right:
                {
                    return new Point(0.0, 0.0);
                }
                default:
                {
                    string message = "Invalid expand direction: " + expandDirection;
                    throw new NotSupportedException(message);
                }
            }
        }
        /// <summary>
        /// Exclusive-or of "is vertical" and "is expanded". Vertical and collapsed gives 90.
        /// Vertical and expanded gives 0. Horizontal and collapsed gives 0. Horizontal and expanded
        /// gives 90. So expanding always switches item rotation between the two values.
        /// </summary>
        private double GetItemRotation(Orientation orientation, bool isExpanded)
        {
            return (orientation == Orientation.Vertical) ^ isExpanded ? 90.0 : 0.0;
        }
    }
}
