/*
 * Controls a progress window of any Window type bound to a ProgressMeterViewModel. Spawner builds
 * the window on the calling thread and must then be used from that thread, since it touches the
 * window and view model directly. ThreadSpawner only stores the settings until Show starts a
 * dedicated STA thread that builds a Spawner and runs its own dispatcher loop; every later call is
 * marshalled to that thread through DispatchedPropertyAccessor. Closing the window shuts that
 * dispatcher down, which ends the thread.
 */
using System;
using System.Threading;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Interop;
using System.Windows.Threading;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.ProgressMeter.Helpers;
using IWin32Window = System.Windows.Interop.IWin32Window;

namespace BelreVo.Utilities.ProgressMeter
{
	public class Spawner<TWindowType> : ISpawner where TWindowType : Window, new()
	{
		private readonly Window _progressMeter;
		private readonly ProgressMeterViewModel _viewModel;

		public Spawner(string title, string status, bool indeterminate, bool cancelable, IntPtr owner)
		{
			_viewModel = new ProgressMeterViewModel
			{
				Title = title,
				Status = status,
				Indeterminate = indeterminate,
				Cancelable = cancelable
				
			};

			var window = new TWindowType();
			window.DataContext = _viewModel;
			_progressMeter = window;

			var windowInteropHelper = new WindowInteropHelper(_progressMeter);
			// Ownership is set by native handle, so the owner can be a non-WPF window.
			windowInteropHelper.Owner = owner;

			_progressMeter.Closing += WinApi.SetOwnerAsForegroundOnClosing;
		}

		public void Title(string title)
		{
			_viewModel.Title = title;
		}

		public void Status(string status)
		{
			_viewModel.Status = status;
		}

		public void Progress(double progress)
		{
			_viewModel.Progress = progress;
		}

		public void Indeterminate(bool indeterminate)
		{
			_viewModel.Indeterminate = indeterminate;
		}

		public void AddWarning(string warning)
		{
			_viewModel.AddWarning(warning);
		}

		public bool Canceled()
		{
			return _viewModel.Canceled;
		}

		public Dispatcher Dispatcher => _progressMeter.Dispatcher;

		public void Show()
		{
			_progressMeter.Show();
			var windowInteropHelper = new WindowInteropHelper(_progressMeter);
			// The window handle exists only after the window has been shown, so foreground
			// activation has to come after Show.
			WinApi.SetForegroundWindow(windowInteropHelper.Handle);
		}

		public void Close()
		{
			_progressMeter.Close();
		}

		/// <summary>
		/// Forwards subscriptions to the window's own Closed event; ThreadSpawner uses it to stop
		/// its dispatcher.
		/// </summary>
		public event EventHandler Closed
		{
			add => _progressMeter.Closed += value;
			remove => _progressMeter.Closed -= value;
		}
	}

	public class ThreadSpawner<TWindowType> : ISpawner, IDisposable where TWindowType : Window, new()
	{
		private Spawner<TWindowType> _spawner;
		private readonly IntPtr _owner;
		private readonly string _title;
		private readonly string _status;
		private readonly bool _indeterminate;
		private readonly bool _cancelable;

		public void Progress(double progress)
		{
			// Each call blocks until the window thread has applied the value; errors are logged,
			// not thrown.
			DispatchedPropertyAccessor.TrySetProperty(_spawner.Dispatcher, x => _spawner.Progress(x), progress);
		}

		public void Status(string status)
		{
			DispatchedPropertyAccessor.TrySetProperty(_spawner.Dispatcher, x => _spawner.Status(x), status);
		}

		public void Indeterminate(bool indeterminate)
		{
			DispatchedPropertyAccessor.TrySetProperty(_spawner.Dispatcher, x => _spawner.Indeterminate(x), indeterminate);
		}

		public void Title(string title)
		{
			DispatchedPropertyAccessor.TrySetProperty(_spawner.Dispatcher, x => _spawner.Title(x), title);
		}

		public void AddWarning(string warning)
		{
			DispatchedPropertyAccessor.TrySetProperty(_spawner.Dispatcher, x => _spawner.AddWarning(x), warning);
		}

		public bool Canceled()
		{
			// If the read fails, false is returned, so the caller carries on as if nothing was
			// canceled.
			return DispatchedPropertyAccessor.TryGetProperty(_spawner.Dispatcher, () => _spawner.Canceled());
		}

		public ThreadSpawner(string title, string status, bool indeterminate, bool cancelable, IntPtr ownerHwnd)
		{
			_title = title;
			_status = status;
			_indeterminate = indeterminate;
			_cancelable = cancelable;
			_owner = ownerHwnd;
		}

		public void Show()
		{
			try
			{
				SpawnNewProgressMeterWindow();
			}
			catch (Exception ex)
			{
				Log.Warn("Unable to create Progress Meter thread:", ex);
			}
		}

		private void SpawnNewProgressMeterWindow()
		{
			//This will allow us to wait for the window to open in the other thread
			//before we return the spawner object
			var spawnEvent = new AutoResetEvent(false);
			// Filled in by the new thread and copied into _spawner after the wait returns; it
			// stays null if construction failed.
			Spawner<TWindowType> spawner = null;

			var progressMeterThread = new Thread(() =>
			{
				Dispatcher dispatcher = null;
				try
				{
					// Set up a new Dispatcher inside the new thread
					dispatcher = Dispatcher.CurrentDispatcher;
					dispatcher.UnhandledException += (sender, args) =>
					{
						Log.Error("Error in progress meter thread", args.Exception.GetBaseException());
						dispatcher.InvokeShutdown();
						args.Handled = true;
					};

					spawner = new Spawner<TWindowType>(_title, _status, _indeterminate, _cancelable, _owner);

					// Closing the window ends Dispatcher.Run below, letting the thread finish.
					spawner.Closed += (sender, e) => { dispatcher.InvokeShutdown(); };

					//Notify the main thread that the window has loaded
					spawnEvent.Set();
					// The caller is released before this call, so the window may not be visible
					// yet when Show returns.
					spawner.Show();

					Dispatcher.Run();
				}
				catch (Exception ex)
				{
					// Signaled here too so the waiting caller is never blocked forever; _spawner
					// then stays null.
					spawnEvent.Set();
					if (dispatcher != null)
					{
						dispatcher.InvokeShutdown();
					}

					Log.Error("Error starting progress meter thread", ex);
				}
			});

			// WPF windows need an STA thread, and the background flag keeps this thread from
			// holding the process open.
			progressMeterThread.SetApartmentState(ApartmentState.STA);
			progressMeterThread.IsBackground = true;
			progressMeterThread.Start();
			// Blocks the caller until the spawner exists or startup has failed.
			spawnEvent.WaitOne();

			_spawner = spawner;
		}

		public void Close()
		{
			Dispose();
		}

		public void Dispose()
		{
			try
			{
				//Invoke this to ensure that the ProgressMeter
				// is disposed of on the appropriate thread
				_spawner?.Dispatcher.Invoke(new MethodInvoker(()=>
				{
					// Runs on the window's thread, and its Closed handler then shuts the
					// dispatcher down; without a spawner nothing happens.
					_spawner.Close();
				}));
			}
			catch (Exception ex)
			{
				Log.Error("Unable to dispose of Progress Meter:", ex);
			}
		}
	}
}
