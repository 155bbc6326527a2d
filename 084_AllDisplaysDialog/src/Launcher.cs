/*
 * Starts a component on a background thread. The public overloads build the launch parameters on
 * the calling thread, merging a DisplayMode entry ("1" when outside is true, else "0") with the
 * component's own parameters, and then pass everything to a new thread. That thread checks the
 * argument bundle, launches the component through the COM application object, records a usage
 * event and brings the given window to the foreground if a handle was supplied. A COM failure is
 * logged and ends the sequence.
 */
using BelreVo.Interop.BelreVoApp;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;

namespace AllDisplaysDialog
{
	public static class Launcher
	{
		public static void LaunchComponent(ComponentNode component, bool outside)
		{
			// IntPtr.Zero means no window is brought to the foreground after the launch.
			LaunchComponent(component, outside, IntPtr.Zero);
		}

		public static void LaunchComponent(ComponentNode component, bool outside, IntPtr hwnd)
		{
			// GetLaunchParams runs here on the caller's thread, before the new thread starts; if
			// the component returns null parameters, launchParams stays null and the thread exits
			// without launching.
			LaunchComponentArgs args = new LaunchComponentArgs() { component = component, outside = outside, hwnd = hwnd, launchParams = GetLaunchParams(component, outside) };
			Thread thread = new Thread(new ParameterizedThreadStart(LaunchComponentAsync));
			thread.Start(args);
		}

		private static void LaunchComponentAsync(object obj)
		{
			LaunchComponentArgs args = GetValidatedArgs(obj);

			if (args == null) { return; }

			string componentId = args.component.ComponentID;
			Array launchParams = args.launchParams;

			try
			{
				IBelreVoAppInternal belreVoApp = new BelreVoAppInternalClass();
				belreVoApp.LaunchSerializedComponent(componentId, launchParams);

				Dictionary<string, string> usageParams = new Dictionary<string, string>();
				usageParams.Add("Component", componentId);
				usageParams.Add("Action", "All Displays");
				Log.Usage("ComponentActivate", usageParams);
			}
			catch (COMException e)
			{
				// Only a COMException is caught here; it skips the foreground switch and the
				// success log.
				Logger.LogException(e, "failed to launch component");
				return;
			}

			// set foreground window
			if (args.hwnd != IntPtr.Zero)
			{
				WindowUtil.SetForegroundWindow(args.hwnd);
			}

			Logger.Info("launched component: " + componentId);
		}

		private static LaunchComponentArgs GetValidatedArgs(object obj)
		{
			LaunchComponentArgs args = obj as LaunchComponentArgs;
			if (args == null || args.component == null) { return null; }
			string componentId = args.component.ComponentID;
			if (componentId == null || componentId == string.Empty) { return null; }
			if (args.launchParams == null) { return null; }
			return args;
		}

		private static Array GetLaunchParams(ComponentNode component, bool outside)
		{
			var paramMap = new Dictionary<string, string>();
			paramMap.Add("DisplayMode", (outside ? "1" : "0"));
			Dictionary<string, string> componentParamMap = component.GetLaunchParameters();
			if (componentParamMap == null)
			{
				return null;
			}

			// Append uses Dictionary.Add, so a component parameter that is also named DisplayMode
			// throws ArgumentException.
			paramMap.Append(componentParamMap);
			return ConvertDictionaryToArray(paramMap);
		}

		private static Array ConvertDictionaryToArray(Dictionary<string, string> map)
		{
			// Convert Dictionary<string, string> map into array
			// [number of params][2] = key-value params object array 
			// [0][0] = key, [0][1] = value
			Array paramsArray = Array.CreateInstance(typeof(object), map.Count, 2);

			// For two entries this gives a 2×2 object array: row 0 holds the first key and value,
			// and row 1 holds the second, in the dictionary's enumeration order.
			int index = 0;
			foreach (KeyValuePair<string, string> pair in map)
			{
				paramsArray.SetValue(pair.Key, index, 0);
				paramsArray.SetValue(pair.Value, index, 1);
				index++;
			}

			return paramsArray;
		}

		private static void Append(this Dictionary<string, string> d1, Dictionary<string, string> d2)
		{
			foreach (KeyValuePair<string, string> pair in d2)
			{
				d1.Add(pair.Key, pair.Value);
			}
		}

		private class LaunchComponentArgs
		{
			public ComponentNode component;
			public bool outside;
			public IntPtr hwnd = IntPtr.Zero;
			public System.Array launchParams;
		}
	}
}
