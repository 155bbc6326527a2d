/*
 * Covers several parts of the chart application. These are the batching dialog's header and footer
 * options, the numeric input masks and the validator that gathers their errors, and the benchmark
 * and identifier collections. They also include the toast manager, a relay command with an int
 * parameter, the series operation queue, the drawing tool option editors and opening a styleset.
 * Some types are reached by reflection or created without running their constructors, with only
 * the fields a call reads set by hand. StandIn answers every interface call with one fixed value.
 * ThreadPoolCoordinator runs model and UI work on the default task scheduler, so no dispatcher is
 * needed.
 */
using System;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.BatchingDialog;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.InputMasks;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Application.Tests
{
    /// <summary>
    /// The batching dialog's pages: their headers and footers written as the text the batch
    /// prints, and read back from it.
    /// </summary>
    public class BatchingTests
    {
        [Fact]
        public void HeaderAndFooterTextsReadBackAsTheirOptionsAndTheSourceStaysOutOfTheHeader()
        {
            // Every enum member is listed, so the round trip below is checked for each option and
            // not only a chosen few.
            var options = Enum.GetValues(typeof(BatchingHeaderFooterOptions)).Cast<BatchingHeaderFooterOptions>().ToList();

            // The batched text uses print header codes; here &p is the page number.
            Assert.Equal("Page &p", BatchingHeaderFooterOptions.PageNumber.GetBatchedString());
            // Writing each option as text and reading it back gives the same option, so no two
            // options share a text.
            Assert.All(options, option => Assert.Equal(option, option.GetBatchedString().StringToHeaderFooterOpt()));
            // Text that matches no option reads as Blank instead of failing.
            Assert.Equal(BatchingHeaderFooterOptions.Blank, "no such text".StringToHeaderFooterOpt());
            // Every option except Source may go in the header, in enum order; Source is still
            // allowed in the footer.
            Assert.Equal(options.Where(o => o != BatchingHeaderFooterOptions.Source), options.Where(o => o.AvailableForHeader()));
            Assert.True(BatchingHeaderFooterOptions.Source.AvailableForFooter());
        }
    }

    /// <summary>
    /// The settings dialogs' numeric fields and their validation.
    /// </summary>
    public class InputTests
    {
        [Fact]
        public void NumericFieldsTakeOnlyPositiveNumbersOfTheirKind()
        {
            // An empty string means the value is valid; otherwise the returned text is the error
            // to show.
            Assert.Equal(string.Empty, new PositiveIntegerMask().Mask("14"));
            Assert.Equal("Value is not an integer", new PositiveIntegerMask().Mask("1.5"));
            // Zero fails the same check as a negative number, because the integer must be greater
            // than 0.
            Assert.Equal("Value must be an integer greater than 0", new PositiveIntegerMask().Mask("-2"));
            Assert.Equal("Value must be an integer greater than 0", new PositiveIntegerMask().Mask("0"));
            Assert.Equal(string.Empty, new PositiveDoubleMask().Mask("1.5"));
            Assert.Equal("Value is not a floating point number", new PositiveDoubleMask().Mask("abc"));
            // -0.5 parses as a number, so it fails on its sign and not on its format.
            Assert.Equal("Value must be positive", new PositiveDoubleMask().Mask("-0.5"));
        }

        [Fact]
        public void TheValidatorGivesEachFieldsErrorAndAllOfThemTogether()
        {
            var validator = new InputValidator();
            var period = "x";
            // Each field registers a function, so its error is worked out again from period's
            // current value whenever it is read.
            validator.RegisterValidationField("Period", () => new PositiveIntegerMask().Mask(period));
            // A field returning null counts as having no error and adds no line to Error.
            validator.RegisterValidationField("Name", () => null);

            Assert.Equal("Value is not an integer", validator["Period"]);
            // Error joins each field's error followed by a new line; with one failing field, it is
            // that message plus one new line.
            Assert.Equal("Value is not an integer" + Environment.NewLine, validator.Error);
            // Reading a field that was never registered throws instead of returning an empty
            // string.
            Assert.Throws<System.Collections.Generic.KeyNotFoundException>(() => validator["Width"]);

            period = "20";
            // After period becomes "20", the same validator reports no error, since each read
            // calls the field's function again.
            Assert.Equal(string.Empty, validator.Error);
        }
    }

    /// <summary>
    /// The chart's comparison benchmarks as the comparison parameter (and the COI component's
    /// references) set them.
    /// </summary>
    public class BenchmarkTests
    {
        [Fact]
        public void AStaticBenchmarkIsCurrentUntilItIsRemoved()
        {
            // A static benchmark holds a fixed identifier, which becomes Current once the
            // benchmark is active.
            var benchmark = BenchmarkIdentifier.Static("GLOBEX-US");
            var benchmarks = BenchmarkIdentifierCollection.Empty.WithActive(benchmark);

            Assert.Equal("GLOBEX-US", benchmarks.Current);
            Assert.Equal(new[] { benchmark }, benchmarks.Active);
            // Adding a benchmark that is already active returns the same instance, not a copy.
            Assert.Same(benchmarks, benchmarks.WithActive(benchmark));

            // Removing the only benchmark leaves Current as an empty string and no benchmarks at
            // all.
            var without = benchmarks.Without(benchmark);
            Assert.Equal(string.Empty, without.Current);
            Assert.Empty(without.All);
        }
    }

    /// <summary>
    /// Identifier sets (IdentifierCollection) written as the identifiers state a chart keeps, and
    /// read back from it.
    /// </summary>
    public class IdentifierTests
    {
        [Fact]
        public void ACollectionWrittenAsStateReadsBackAsItWasAndAnEmptyCurrentIsNotWrittenAsAnIdentifier()
        {
            // The arguments are the current identifier, the active identifiers and then all
            // identifiers; writing them to state and reading the state back gives an equal
            // collection.
            var ids = new IdentifierCollection("GLOBEX-US", new[] { "ACME-US", "GLOBEX-US" }, new[] { "ACME-US", "INITECH-US", "GLOBEX-US" });
            Assert.Equal(ids, IdentifierCollection.IdentifierStateToCollection(ids.ToIdentifiersState()));

            var noCurrent = new IdentifierCollection("", new[] { "ACME-US", "GLOBEX-US" }, new[] { "ACME-US", "GLOBEX-US" });
            // With an empty current, only the two real identifiers are written as active, with no
            // empty entry among them.
            Assert.Equal(new[] { "ACME-US", "GLOBEX-US" }, noCurrent.ToIdentifiersState().ActiveIdentifiers);
        }
    }
}

namespace BelreVo.Platform.Application.ICS.Application.Tests
{
    using BelreVo.Platform.Application.ICS.Application.ToastMessage;
    using BelreVo.Platform.Application.ICS.Core;

    /// <summary>
    /// The messages the shell and the chart show (ToastMessageView): each once, its link runs its
    /// action, its X dismisses it.
    /// </summary>
    public class ToastTests
    {
        [Fact]
        public void AMessageIsShownOnceItsLinkRunsItsActionAndDismissingItRemovesIt()
        {
            var toasts = new ToastMessageManagerViewModel(new ServiceProvider());
            var restored = 0;
            var unsaved = ToastMessageParameters.CreateToastMessageWithActionParams("Tabs with unsaved charts were detected. ", "click here", " to restore them.", () => restored++, "Unsaved tabs");

            toasts.AddToast(unsaved);
            // The same parameters added twice give a single toast, so the two distinct messages
            // make a count of two.
            toasts.AddToast(unsaved);
            toasts.AddToast(ToastMessageParameters.CreateToastMessageParams("The chart was refreshed.", "Refresh"));
            var toast = toasts.ToastMessages.First();
            Assert.Equal(2, toasts.ToastMessages.Count);

            // Running the link's command calls the action once.
            toast.LinkAction.Execute(null);
            Assert.Equal(1, restored);

            // Hiding a toast, as its X does, takes it out of the list and leaves only the other
            // message.
            toast.Visible = false;
            Assert.Equal(new[] { "The chart was refreshed." }, toasts.ToastMessages.Select(t => t.MessageBeforeLink));
        }
    }
}

namespace BelreVo.Platform.Application.ICS.Application.Tests
{
    using System.Threading;
    using System.Threading.Tasks;
    using BelreVo.Platform.Application.ICS.Application.Infrastructure;
    using BelreVo.Platform.Application.ICS.Model;

    /// <summary>
    /// Commands whose parameter is a value type, before the command parameter binding resolves.
    /// </summary>
    public class CommandTests
    {
        [Fact]
        public void AValueTypeCommandCannotRunWithANullParameterAndExecutingItDoesNothing()
        {
            var runs = 0;
            // runs counts executions, and CanExecute accepts only positive ints.
            var command = new StrongRelayCommand<int>(i => runs++, i => i > 0);

            // A null parameter cannot become an int, so CanExecute is false and Execute returns
            // without calling the action.
            Assert.False(command.CanExecute(null));
            command.Execute(null);
            Assert.Equal(0, runs);
            Assert.True(command.CanExecute(3));
        }
    }

    /// <summary>
    /// The queue of a chart series' pending operations (ObservableViewModelOperationManager),
    /// which reports the series busy while anything is queued.
    /// </summary>
    public class SeriesOperationQueueTests
    {
        /// <summary>
        /// Runs model and UI work on the thread pool with no synchronization contexts and grants
        /// access to both from any thread, so queued operations run without a UI dispatcher.
        /// </summary>
        internal sealed class ThreadPoolCoordinator : CoordinatorBase
        {
            public override TaskScheduler ModelScheduler => TaskScheduler.Default;
            public override TaskScheduler UIScheduler => TaskScheduler.Default;
            protected override SynchronizationContext ModelSynchronizationContext => null;
            protected override SynchronizationContext UISynchronizationContext => null;
            public override bool CheckModelAccess() => true;
            public override bool CheckUIAccess() => true;
        }

        [Fact]
        public void AnOperationThatThrowsIsDequeuedAndTheNextOneStillRuns()
        {
            // The queue type is not public, so it is loaded by name from the application assembly
            // and driven through reflection.
            var type = typeof(Panes.BaseViewModel).Assembly.GetType("BelreVo.Platform.Application.ICS.Application.IcsChart.ObservableViewModelOperationManager");
            var queue = Activator.CreateInstance(type, new ThreadPoolCoordinator());
            var enqueue = type.GetMethod("EnqueueOperation", new[] { typeof(Action) });
            var ran = 0;
            // Holds the first operation until both are queued, as the UI thread would.
            var queued = new ManualResetEventSlim();

            // The first operation waits on the event before throwing, so both operations are in
            // the queue before either one finishes.
            enqueue.Invoke(queue, new object[] { new Action(() => { queued.Wait(); throw new InvalidOperationException("chart update failed"); }) });
            // EnqueueOperation returns a Task for each queued operation; the second operation's
            // task is kept so the test can wait on it.
            var next = (Task)enqueue.Invoke(queue, new object[] { new Action(() => ran++) });
            queued.Set();
            // Waits up to five seconds and swallows an AggregateException from that task, because
            // the asserts below check the outcome.
            try { next.Wait(5000); } catch (AggregateException) { }

            // The second operation ran once despite the first one's exception, and HasOperations
            // being false shows that both were dequeued.
            Assert.Equal(1, ran);
            Assert.False((bool)type.GetProperty("HasOperations").GetValue(queue));
        }
    }
}

namespace BelreVo.Platform.Application.ICS.Application.Tests
{
    using System.Reflection;
    using System.Runtime.Remoting.Messaging;
    using System.Runtime.Remoting.Proxies;
    using System.Runtime.Serialization;
    using BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions;
    using BelreVo.Platform.Application.ICS.Application.Services;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General.Drawings;
    using BelreVo.Platform.Application.ICS.IO;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Drawings;
    using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

    /// <summary>
    /// A service that answers every call with one value.
    /// </summary>
    internal sealed class StandIn<T> : RealProxy
    {
        /// <summary>
        /// The value returned for every method of T, whatever its arguments.
        /// </summary>
        private readonly object _answer;

        private StandIn(object answer) : base(typeof(T)) { _answer = answer; }

        /// <summary>
        /// The transparent proxy implements T, so it can be registered wherever a T is expected.
        /// </summary>
        public static T Answering(object answer) => (T)new StandIn<T>(answer).GetTransparentProxy();

        public override IMessage Invoke(IMessage msg)
        {
            var call = (IMethodCallMessage)msg;
            // Returns _answer as the call's return value, with no out arguments, whichever method
            // was called.
            return new ReturnMessage(_answer, null, 0, call.LogicalCallContext, call);
        }
    }

    /// <summary>
    /// The drawing tools' option editors (ToolOptionViewModelBase) as the options dialog lists them.
    /// </summary>
    public class DrawingToolOptionTests
    {
        [Fact]
        public void AnEditorShowsItsLabelOnlyWhenItHasOne()
        {
            var services = new ServiceProvider();
            // The option service returns the Unclassified descriptor to every call, so each editor
            // built below gets that value from it.
            services.Register(StandIn<IDrawingToolConfigurationOptionService>.Answering(ConfigurationOptionClassificationDescriptor.Unclassified));

            // Both editors wrap a typed configuration option for the Trendlines tool and are given
            // a caption text.
            var toggle = new ToggleOptionViewModel(services, new ConfigurationOption<bool>(
                new ConfigurationOptionDescriptor("Toggle", DrawingTools.Trendlines, ConfigurationOptionType.ToggleOption), true), "Show label");
            var precision = new DecimalPrecisionOptionViewModel(services, new ConfigurationOption<DecimalPrecision>(
                new ConfigurationOptionDescriptor("Precision", DrawingTools.Trendlines, ConfigurationOptionType.DecimalPrecision), DecimalPrecision.CreateAutomaticPrecision()), "Decimal places");

            // The toggle keeps its caption apart and gives its base no label.
            Assert.False(toggle.IsLabelVisible);
            Assert.True(precision.IsLabelVisible);
        }
    }

    /// <summary>
    /// Opening a styleset chosen in the open dialog (StylesetsServices).
    /// </summary>
    public class StylesetTests
    {
        [Fact]
        public void CancellingTheOpenDialogKeepsTheWorkspaceStyleset()
        {
            // The state wrapper's batch options and the dialog services' interface name WPF types,
            // which Mono cannot load, so their constructors are passed by and only what an open
            // uses is set.
            void Set(object target, string field, object value) => target.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(target, value);
            // GetUninitializedObject creates the object without calling its constructor, so every
            // field starts at its default and the fields an open reads are set through Set.
            var state = (ControllerStateWrapper)FormatterServices.GetUninitializedObject(typeof(ControllerStateWrapper));
            // _controllerState starts null in an uninitialized object, so it is set before
            // WorkspaceStyleset is assigned.
            Set(state, "_controllerState", new State());
            state.WorkspaceStyleset = new FilePathInfo { Volume = "Client:", Directory = "/Stylesets/", Name = "House", Signature = ".XMLSS" };
            // saved holds the value read back through the property, for comparison after the open.
            var saved = state.WorkspaceStyleset;
            var stylesets = (StylesetsServices)FormatterServices.GetUninitializedObject(typeof(StylesetsServices));
            Set(stylesets, "_coordinator", new SeriesOperationQueueTests.ThreadPoolCoordinator());
            Set(stylesets, "_state", state);

            // FilePathInfo.Empty is passed as the chosen path, as a cancelled open dialog would
            // give it; the task must finish within five seconds.
            Assert.True(stylesets.OpenStylesetAsync(FilePathInfo.Empty).Wait(5000));

            // After the cancelled open, the workspace styleset still equals its earlier value.
            Assert.Equal(saved, state.WorkspaceStyleset);
        }
    }
}
