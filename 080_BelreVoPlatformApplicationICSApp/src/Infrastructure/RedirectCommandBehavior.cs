/*
 * Behavior that forwards a routed command to another command. It adds a CommandBinding for
 * SourceCommand to the associated element, and that binding's CanExecute and Executed handlers
 * query and run TargetCommand with the routed parameter. The binding is added on attach, rebuilt
 * when SourceCommand changes and removed on detach.
 */
using System.Windows;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Interactivity;

    public class RedirectCommandBehavior : Behavior<UIElement>
    {
        public static readonly DependencyProperty SourceCommandProperty =
            DependencyProperty.Register("SourceCommand", typeof(ICommand),
                typeof(RedirectCommandBehavior), new PropertyMetadata(
                    (d, e) => ((RedirectCommandBehavior)d).OnSourceCommandChanged(e)
                )
            );
        /// <summary>
        /// TargetCommand is read on every CanExecute query and execution, so it needs no change
        /// callback; a new target takes effect on the next query.
        /// </summary>
        public static readonly DependencyProperty TargetCommandProperty =
            DependencyProperty.Register("TargetCommand", typeof(ICommand),
                typeof(RedirectCommandBehavior));

        /// <summary>
        /// The one binding this behavior currently owns in the element's CommandBindings. Only this
        /// instance is removed, so other bindings for the same command are left alone.
        /// </summary>
        private CommandBinding _CommandBinding;

        public ICommand SourceCommand
        {
            get { return (ICommand)GetValue(SourceCommandProperty); }
            set { SetValue(SourceCommandProperty, value); }
        }

        public ICommand TargetCommand
        {
            get { return (ICommand)GetValue(TargetCommandProperty); }
            set { SetValue(TargetCommandProperty, value); }
        }

        protected override void OnAttached()
        {
            base.OnAttached();

            AddCommandBinding();
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();

            RemoveCommandBinding();
        }

        private void OnSourceCommandChanged(DependencyPropertyChangedEventArgs e)
        {
            // Removing before adding keeps a single binding from this behavior in the collection
            // after SourceCommand changes.
            RemoveCommandBinding();
            AddCommandBinding();
        }

        private void AddCommandBinding()
        {
            // Before attachment, or while there is no source command, nothing is added; OnAttached
            // adds the binding later.
            if (AssociatedObject != null && SourceCommand != null)
            {
                _CommandBinding = new CommandBinding(SourceCommand,
                    OnSourceCommandExecuted,
                    OnSourceCommandCanExecute);

                AssociatedObject.CommandBindings.Add(_CommandBinding);
            }
        }

        private void RemoveCommandBinding()
        {
            if (AssociatedObject != null && _CommandBinding != null)
            {
                AssociatedObject.CommandBindings.Remove(_CommandBinding);
            }
        }

        private void OnSourceCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // With no target command, CanExecute stays at its default of false, so the source
            // command appears disabled.
            if (TargetCommand != null)
            {
                e.CanExecute = TargetCommand.CanExecute(e.Parameter);
            }
        }

        private void OnSourceCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            // CanExecute is checked again so that a target which has become unavailable since the
            // last query is not executed.
            if (TargetCommand != null && TargetCommand.CanExecute(e.Parameter))
            {
                TargetCommand.Execute(e.Parameter);
            }
        }
    }
}
