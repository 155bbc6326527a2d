/*
 * Builds a tree-shaped log for the troubleshooting pane and can render it as indented text. Static
 * Root and Current track the tree and the node where new entries go: callers call OpenTopic on
 * Current to descend into a new titled child, and CloseTopic to climb back to its parent.
 * Initialize must run first, since Root and the shared blank node are created there. Each added
 * message, link or measurement also moves that blank node to the end of Root's children.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Controls;
using System.Windows.Data;
using BelreVo.TaskPane.Lib;


namespace BelreVo.TaskPane.Panes.Troubleshooting.ViewModel
{
    public class TreeLogViewModel : TreeViewViewModelBase
    {
        // ReSharper disable RedundantNameQualifier
        private static TreeLogViewModel Empty { get; set; }
        public static TreeLogViewModel Root { get; set; }
        public static TreeLogViewModel Current { get; set; }
        // ReSharper restore RedundantNameQualifier

        public string Message { get; set; }
        public string Tag { get; set; }

        public string Description { get; set; }

        public object Value { get; set; }

        public Constants.MeasureUnits Units { get; set; }

        /// <summary>
        /// Only measurements and aggregates count; plain messages and links do not.
        /// </summary>
        public bool HasMeasurements
        {
            get { return Measurements.Count != 0 || Aggregates.Count != 0; }
        }

        public bool IsMeasurement { get; set; }
        public bool IsHyperLink { get; set; }
        /// <summary>
        /// Entries are sorted into these three lists by kind, in addition to being constructed with
        /// this node as their parent.
        /// </summary>
        public readonly List<TreeLogViewModel> Measurements = new List<TreeLogViewModel>();
        public readonly List<TreeLogViewModel> Aggregates = new List<TreeLogViewModel>();
        public readonly List<TreeLogViewModel> NormalMessages = new List<TreeLogViewModel>();

        public TreeLogViewModel(TreeViewViewModelBase parent, string message) : base(parent, true)
        {
            Message = message;
            IsHyperLink = false;
        }

        private TreeLogViewModel(bool isExpanded)
            : base(isExpanded)
        {
            IsHyperLink = false;
        }

        protected override string UsageLogPrefix
        {
            get { return "TreeLogView"; }
        }

        public void AddMessage(string message)
        {
            var viewModel = new TreeLogViewModel(this, message)
            {
                IsMeasurement = false,
                Units = Constants.MeasureUnits.None
            };
            NormalMessages.Add(viewModel);
            EnsureLastElementIsEmpty();
        }

        public void AddHyperlink(string message, string tag)
        {
            var viewModel = new TreeLogViewModel(this, message)
            {
                IsMeasurement = false,
                Units = Constants.MeasureUnits.None,
                IsHyperLink = true,
                Tag = tag
            };
            NormalMessages.Add(viewModel);
            EnsureLastElementIsEmpty();
        }

        public void AddMeasurement(string message, string description, object value, Constants.MeasureUnits units, bool isAggregate)
        {
            // A null message is built from the parts; e.g. description "Average" and value 5 give
            // "Average: 5".
            if (message == null)
                message = description + ": " + value;

            var viewModel = new TreeLogViewModel(this, message)
            {
                IsMeasurement = true,
                Description = description,
                Value = value,
                Units = units
            };

            if (isAggregate)
                Aggregates.Add(viewModel);
            else
                Measurements.Add(viewModel);
            EnsureLastElementIsEmpty();
        }

        public void OpenTopic(string title)
        {
            // The new node takes this node as its parent and becomes Current, so it must be closed
            // once to return here.
            Current = new TreeLogViewModel(this, title);
        }

        public void CloseTopic()
        {
            // Moves Current to this node's parent; when called on Current, each call undoes one
            // OpenTopic.
            Current = (TreeLogViewModel)Parent;
        }

        public static void Initialize()
        {
            //ReSharper disable RedundantNameQualifier
            Root = new TreeLogViewModel(true);
            Current = Root;
            Empty = new TreeLogViewModel(true) {Message = ""};
            //ReSharper restore RedundantNameQualifier
        }

        public static void EnsureLastElementIsEmpty()
        {
            // Removing first keeps a single copy of the blank node, always as Root's last child.
            Root.Children.Remove(Empty);
            Root.Children.Add(Empty);
        }

        public static void Clear()
        {
            // Clearing Children also drops the blank node until the next EnsureLastElementIsEmpty
            // call re-adds it.
            Root.Children.Clear();
            Root.Aggregates.Clear();
            Root.Measurements.Clear();
            Root.NormalMessages.Clear();
        }

        //ReSharper disable once InconsistentNaming
        public static string ToString()
        {
            var builder = new StringBuilder();
            var indentationStack = new Stack<int>();
            var logViewModelStack = new Stack<TreeLogViewModel>();

            // Top-level nodes are pushed in reverse so they pop in display order, each at
            // indentation 0.
            foreach (var logViewModel in Root.Children.ToArray().Reverse())
            {
                logViewModelStack.Push((TreeLogViewModel)logViewModel);
                indentationStack.Push(0);
            }

            // Iterative depth-first walk using parallel stacks of nodes and levels; e.g. Root
            // children A and B, with C under A, yield the lines "A", "     C", "B". Each indent
            // level is five spaces and each line ends with CRLF.
            while (logViewModelStack.Count != 0)
            {
                var logViewModel = logViewModelStack.Pop();
                var indentationLevel = indentationStack.Pop();

                for (var i = 0; i < indentationLevel; ++i)
                    builder.Append(@"     ");
                builder.Append(logViewModel.Message);
                builder.Append("\r\n");

                if (!logViewModel.HasChildren) continue;

                // Children are pushed in reverse, one level deeper, so they print right after
                // their parent and in order.
                foreach (var logViewModelChild in logViewModel.Children.ToArray().Reverse())
                {
                    logViewModelStack.Push((TreeLogViewModel)logViewModelChild);
                    indentationStack.Push(indentationLevel + 1);
                }
            }

            return builder.ToString();
        }
    }

    [ValueConversion(typeof(TreeViewViewModelBase), typeof(TreeLogViewModel))]
    public class TreeLogConverter : SafeValueConverter
    {
        /// <summary>
        /// Both directions are plain casts: null passes through, and an object of another type
        /// throws InvalidCastException.
        /// </summary>
        public override object ConvertImplementation(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (TreeLogViewModel)value;
        }

        public override object ConvertBackImplementation(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (TreeViewViewModelBase)value;
        }
    }

}
