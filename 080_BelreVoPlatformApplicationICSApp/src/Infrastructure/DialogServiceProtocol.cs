/*
 * Runs a GUI service request on a separate STA thread while a modal, invisible helper window
 * blocks the calling UI thread. Execute creates the helper window, which owns itself to the
 * application window and queues ExecuteImpl before calling ShowDialog. ExecuteImpl runs inside
 * that modal loop. It gives the request the helper's window handle as parent, then starts a worker
 * thread. The worker runs a fresh TProtocolImpl and reports back through a TaskCompletionSource.
 * It then sets DialogResult through the UI dispatcher, which ends ShowDialog. The non-generic-impl
 * subclass fixes the implementation to IcsServiceProtocol<TResponse>.
 */
using System;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Threading;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    public class DialogServiceProtocol<TResponse, TProtocolImpl> : IServiceProtocol<TResponse>
        where TResponse : IcsServiceResponse, new()
        where TProtocolImpl : IServiceProtocol<TResponse>, new()
    {
        private const string DialogThreadName = "ICS FENDEMEX Dialog Executor";
        private readonly IApplicationWindow _applicationWindow;

        public DialogServiceProtocol(IApplicationWindow applicationWindow)
        {
            if (applicationWindow == null)
                throw new ArgumentNullException("applicationWindow");

            _applicationWindow = applicationWindow;
        }

        public TResponse Execute(IcsServiceRequest request)
        {
            // Only GuiServiceRequest carries the ParentHwnd that ExecuteImpl fills in, so other
            // request types are rejected before any window is made.
            if (!(request is GuiServiceRequest))
                throw new ArgumentException("DialogServiceProtocol can only execute dialog service requests");

            var executor = new DialogExecutorWindow(_applicationWindow.Handle);
            return executor.Execute((GuiServiceRequest)request);
        }

        private class DialogExecutorWindow : Window
        {
            public DialogExecutorWindow(IntPtr parent)
            {
                // Transparent, borderless, hidden from the taskbar and topmost: the window exists
                // only to provide a modal loop and an owner handle, without showing anything
                // itself.
                AllowsTransparency = true;
                Background = Brushes.Transparent;
                ShowInTaskbar = false;
                WindowStyle = WindowStyle.None;
                Topmost = true;
                new WindowInteropHelper(this).Owner = parent;
            }

            public TResponse Execute(GuiServiceRequest request)
            {
                var tcs = new TaskCompletionSource<TResponse>();
                Task<TResponse> task = tcs.Task;
                task.CrashOnException();

                Action executeImpl = () => ExecuteImpl(request, tcs);
                // Queued before ShowDialog, so it runs once the modal loop is pumping and the
                // window has a handle to give the request.
                Dispatcher.BeginInvoke(executeImpl);

                if (ShowDialog().GetValueOrDefault())
                {
                    // The worker calls SetResult before posting DialogResult = true, so the task
                    // is already complete and Result does not block here.
                    return task.Result;
                }

                // Reached on DialogResult = false after the worker's SetException, and on any
                // other close of the helper window; the inner exception is whatever the task holds
                // at that point.
                throw new TargetInvocationException(task.Exception);
            }

            private void ExecuteImpl(GuiServiceRequest request, TaskCompletionSource<TResponse> taskCompletionSource)
            {
                request.ParentHwnd = (new WindowInteropHelper(this)).Handle;

                var uiDispatcher = Dispatcher;
                // A new TProtocolImpl is created per request on this thread, so the blocking
                // protocol call never runs on the UI dispatcher.
                var thread = new Thread(() => {
                    try 
                    {
                        var protocol = new TProtocolImpl();
                        var result = protocol.Execute(request);
                        taskCompletionSource.SetResult(result);
                        // Setting DialogResult has to happen on the window's own dispatcher; doing
                        // so closes the modal window and makes ShowDialog return true.
                        uiDispatcher.BeginInvoke((Action)(() => { DialogResult = true; }));
                    }
                    catch (Exception e) 
                    {
                        taskCompletionSource.SetException(e);
                        uiDispatcher.BeginInvoke((Action)(() => { DialogResult = false; }));
                    }
                })
                {
                    Name = DialogThreadName
                };

                // STA is set before Start, since the apartment cannot be changed once the thread
                // runs; WPF windows and many COM dialogs require it.
                thread.SetApartmentState(ApartmentState.STA);
                thread.Start();
            }
        }
    }

    public class DialogServiceProtocol<TResponse> :
        DialogServiceProtocol<TResponse, IcsServiceProtocol<TResponse>>
        where TResponse : IcsServiceResponse, new()
    {
        public DialogServiceProtocol(IApplicationWindow applicationWindow) : base(applicationWindow) { }
    }
}
