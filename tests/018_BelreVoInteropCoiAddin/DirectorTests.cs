/*
 * Tests of the Office add-in's director against an Excel interop application. Each constructor
 * registers this test assembly under a hook key as the component for a ProgId, so
 * RecordingComponent receives the events the director routes to it. The constructor also connects
 * the add-in and loads the ribbon; Dispose disconnects it and re-registers the hook keys from
 * HookKeys.reg. RecordingComponent keeps its state in static fields because the director creates
 * its own instance, so each test clears them first.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;
using Extensibility;
using Microsoft.Office.Core;
using Microsoft.Win32;
using Xunit;

namespace BelreVo.Interop.CoiAddin.Tests
{
    /// <summary>
    /// While a test registers this assembly under the ProgId of the component that the action map
    /// routes PreInit.InitializeWinForms to, this class is that component: it records what the
    /// director hands it.
    /// </summary>
    [ProgId("Coi.NetEnvironment")]
    public class RecordingComponent : ICoiComponent
    {
        /// <summary>
        /// Each entry is the action id, followed by a space and the button tag when the event has
        /// one, then "done" once handling returns.
        /// </summary>
        public static readonly List<string> Received = new List<string>();
        public static ICoiDirectorInternal Director;
        /// <summary>
        /// A one-shot hook: ProcessCommand takes it and clears it before invoking it, so an event
        /// submitted from inside the hook is handled without running the hook again.
        /// </summary>
        public static Action<ICoiEvent> WhileHandling;

        public ICoiDirectorInternal CoiDirectorInternal
        {
            set { Director = value; }
        }

        public void ProcessCommand(ICoiEvent coiEvent)
        {
            // PropertyExists, reached through ICoiEvent2, decides whether a tag suffix is added.
            // For example, action PreInit.InitializeWinForms with tag Refresh.Menu records
            // "PreInit.InitializeWinForms Refresh.Menu".
            var tag = ((ICoiEvent2)coiEvent).PropertyExists("BUTTON_TAG") ? " " + coiEvent.GetProperty("BUTTON_TAG") : "";
            Received.Add(coiEvent.ActionID + tag);
            var whileHandling = WhileHandling;
            WhileHandling = null;
            whileHandling?.Invoke(coiEvent);
            // Recorded after the hook returns, so the order in Received shows whether a submitted
            // event ran inside the first one or after it. When the hook throws, "done" is not
            // added.
            Received.Add("done");
        }
    }

    /// <summary>
    /// The add-in and its director, connected by Office to Excel as OfficeHost does.
    /// </summary>
    public class DirectorTests : SignedIn
    {
        private readonly OfficeAddinClass _addin = new OfficeAddinClass();
        private readonly RibbonUIClass _ribbon = new RibbonUIClass();
        private Array _custom = new object[0];

        public DirectorTests()
        {
            // Must be written before OnConnection, so the director finds this assembly for the
            // ProgId when Excel connects.
            using (var hook = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\COI\HookKeys\Excel\Coi.NetEnvironment"))
                hook.SetValue("Assembly", typeof(RecordingComponent).Assembly.GetName().Name);
            RecordingComponent.Received.Clear();
            RecordingComponent.WhileHandling = null;
            // Connecting in startup mode is expected to send PreInit.InitializeWinForms to the
            // component at once, as the first test checks.
            _addin.OnConnection(new Microsoft.Office.Interop.Excel.Application(), ext_ConnectMode.ext_cm_Startup, _addin, ref _custom);
            _addin.CoiOnRibbonLoad(_ribbon);
        }

        public override void Dispose()
        {
            _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref _custom);
            // The constructor overwrote the Assembly value, so the hook keys are re-registered
            // from the file to restore it.
            global::OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"));
            base.Dispose();
        }

        /// <summary>
        /// A director made from the ProgId, as the parts make one: it speaks for the running one.
        /// </summary>
        private static ICoiDirectorInternal Director => new CoiDirectorClass();

        /// <summary>
        /// An event made by its class id, as the parts make them (059's SubmitAction).
        /// </summary>
        private static ICoiEvent Event(string actionId)
        {
            // Created in-process from the class id and typed as ICoiEvent2, so the ActionID can be
            // set before it is returned as ICoiEvent.
            var coiEvent = CoCreateInstanceInProc.Create<ICoiEvent2>(typeof(CoiEventImplClass).GUID);
            coiEvent.ActionID = actionId;
            return coiEvent;
        }

        [Fact]
        public void ConnectingHandsComponentsTheDirectorAndRaisesTheirStartUpActionsUntilDisconnected()
        {
            Assert.Equal("Microsoft Excel", RecordingComponent.Director.Context.AppName);
            Assert.True(RecordingComponent.Director.Context.IsExcel);
            Assert.Equal(new[] { "PreInit.InitializeWinForms", "done" }, RecordingComponent.Received);

            // After the user closes the add-in, a newly made director is expected to have no
            // context and to refuse to post.
            _addin.OnDisconnection(ext_DisconnectMode.ext_dm_UserClosed, ref _custom);

            Assert.Null(Director.Context);
            Assert.False(Director.PostEventIfComponentLoaded(Event("PreInit.InitializeWinForms")));
        }

        [Fact]
        public void OnlyMappedActionsAreHandledAndEventsSubmittedMeanwhileWaitTheirTurn()
        {
            RecordingComponent.Received.Clear();
            // Submitted while the first event is still being handled. The expected order shows it
            // waits until the first event's "done" rather than running nested inside it.
            RecordingComponent.WhileHandling = handled => ((ICoiDirectorBatcher)Director).SubmitEvent(Event("PreInit.InitializeWinForms"));

            Assert.True(Director.PostEventIfComponentLoaded(Event("PreInit.InitializeWinForms")));
            Assert.Equal(new[] { "PreInit.InitializeWinForms", "done", "PreInit.InitializeWinForms", "done" }, RecordingComponent.Received);

            // An action the map does not route returns false and records nothing.
            Assert.False(Director.PostEventIfComponentLoaded(Event("Sidebar.Toggle")));
            RecordingComponent.WhileHandling = handled => throw new InvalidOperationException("the component failed");
            // A component that throws still yields true; the exception is not expected to escape
            // PostEventIfComponentLoaded.
            Assert.True(Director.PostEventIfComponentLoaded(Event("PreInit.InitializeWinForms")));
        }

        [Fact]
        public void RibbonCallbacksAnswerFromTheSettingsAndAClickBecomesAnEventWithItsTag()
        {
            // The control id is the action id, and the second argument becomes the button tag that
            // the click carries.
            var button = new RibbonControlClass("PreInit.InitializeWinForms", "Refresh.Menu");
            string invalidated = null;
            _ribbon.ControlInvalidated += id => invalidated = id;
            // With no settings yet, the label is empty and the control is enabled.
            Assert.Equal("", _addin.GetLabel(button));
            Assert.True(_addin.GetEnabled(button));

            // The label and enabled state are keyed as the control id plus ".Label" or ".Enabled";
            // the menu content is keyed by the tag alone.
            Director.SetSetting("PreInit.InitializeWinForms.Label", "Prime");
            Director.SetSetting("PreInit.InitializeWinForms.Enabled", false);
            Director.SetSetting("Refresh.Menu", "<menu />");
            ((ICoiDirectorOffice12DynamicMenuing)Director).InvalidateControl("PreInit.InitializeWinForms");

            Assert.Equal("PreInit.InitializeWinForms", invalidated);
            Assert.Equal("Prime", _addin.GetLabel(button));
            Assert.False(_addin.GetEnabled(button));
            Assert.Equal("<menu />", _addin.GetContent(button));

            RecordingComponent.Received.Clear();
            // The click turns into an event for the control's action, carrying its tag.
            _addin.CoiButtonClicked(button, false);
            Assert.Equal(new[] { "PreInit.InitializeWinForms Refresh.Menu", "done" }, RecordingComponent.Received);
        }
    }
}
