/*
 * A static registry of popped-out controls by key name, with callbacks for moving a control back
 * into its sidebar container and for expanding a hidden container. Controls are wrapped in a
 * StyledWrapperControl when popped out, and unwrapped before the pop-in callback receives them.
 * Popped state comes from stored settings, not from the registry.
 */
#region Imports

using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

using BelreVo.TaskPane.Lib;

#endregion Imports

namespace BelreVo.TaskPane.Popout
{
	public static class PopoutManager
	{
		public delegate void MoveInToContainerDelegate(FrameworkElement control, bool isExpanded);

		public delegate void ExpandHiddenContainerDelegate();

		private static Dictionary<string, PopoutControlManager> _popoutWindows;
		private static Dictionary<string, MoveInToContainerDelegate> _delegates;
		private static Dictionary<string, ExpandHiddenContainerDelegate> _expandDelegates;

		static PopoutManager()
		{
			Properties.Resources.Culture = SidebarSettings.Language;

			_popoutWindows = new Dictionary<string, PopoutControlManager>();
			_delegates = new Dictionary<string, MoveInToContainerDelegate>();
			_expandDelegates = new Dictionary<string, ExpandHiddenContainerDelegate>();
		}

		/// <summary>
		/// Add throws if the key already has a pop-in delegate, whereas an expand delegate is
		/// replaced instead.
		/// </summary>
		public static void AddPopinDelegate(string keyName, MoveInToContainerDelegate mDelegate)
		{
			_delegates.Add(keyName, mDelegate);
		}

		public static void RemovePopinDelegate(string keyName)
		{
			if (_delegates.ContainsKey(keyName))
				_delegates.Remove(keyName);
		}

		/// <summary>
		/// Unwrapping clears the wrapper's Content first, so the element has no logical parent when
		/// the delegate places it elsewhere, as WPF allows only one.
		/// </summary>
		public static void ExecutePopInDelegate(string keyName, UserControl control, bool isExpanded)
		{
			if (_delegates.ContainsKey(keyName))
			{
				FrameworkElement target = UnwrapControl(control);
				_delegates[keyName](target, isExpanded);
			}
		}

		public static void AddExpandDelegate(string keyName, ExpandHiddenContainerDelegate eDelegate)
		{
			RemoveExpandDelegate(keyName);
			_expandDelegates.Add(keyName, eDelegate);
		}

		public static void RemoveExpandDelegate(string keyName)
		{
			if (_expandDelegates.ContainsKey(keyName))
				_expandDelegates.Remove(keyName);
		}

		public static bool ControlExists(string keyName)
		{
			if (_popoutWindows.ContainsKey(keyName))
				return true;
			else
				return false;
		}

		/// <summary>
		/// With no stored settings, defaultValue is returned. Stored settings with Popped false
		/// return false even when defaultValue is true.
		/// </summary>
		public static bool GetStoredPoppedStateOrDefault(string controlKeyName, bool defaultValue)
		{
			if (!HasPoppedSetting(controlKeyName))
				return defaultValue;
			else
				return ShouldControlBeFloating(controlKeyName);
		}

		public static bool ShouldControlBeFloating(string keyName)
		{
			var controlSettings = ReadWriteSettings.ReadPopableSettings(keyName);
			if (controlSettings == null || !controlSettings.Popped)
			{
				return false;
			}
			return true;
		}

		public static bool HasPoppedSetting(string settingName)
		{
			if (ReadWriteSettings.ReadPopableSettings(settingName) != null)
				return true;
			return false;
		}

		public static void SetFocusToPoppedOutControl(string keyName)
		{
			if (_popoutWindows.ContainsKey(keyName))
				_popoutWindows[keyName].TakeFocus();
		}

		public static void SetRegSettingToPoppedIn(string keyName)
		{
			var settings = ReadWriteSettings.ReadPopableSettings(keyName);
			if (settings != null)
			{
				settings.Popped = false;
				settings.Persist();
			}
		}

		public static void PopInControl(string keyName, bool enabledInSidebar = true)
		{
			if (_popoutWindows.ContainsKey(keyName))
			{
				_popoutWindows[keyName].PopInControl(enabledInSidebar);
			}
		}

		/// <summary>
		/// The manager is built and set up before its key is added, and Add throws on a duplicate
		/// key.
		/// </summary>
		public static PopoutControlManager AddPopout(string keyName, FrameworkElement control, string title)
		{
			var wrappedControl = WrapControl(control);

			PopoutControlManager manager = PopoutControlFactory.NewPopoutControlManager(keyName, wrappedControl, title);
			_popoutWindows.Add(keyName, manager);
			return manager;
		}

		private static UserControl WrapControl(FrameworkElement control)
		{
			return new StyledWrapperControl { Content = control };
		}

		private static FrameworkElement UnwrapControl(UserControl control)
		{
			var target = control.Content;
			control.Content = null;
			return (FrameworkElement)target;
		}

		public static void ReadyPaneManagerForPopIn()
		{
			Globals.PaneManager.EnsureLoadedAndVisible();
		}

		public static void Reparent(string param)
		{
			foreach (var manager in _popoutWindows.Values)
			{
				manager.ReparentContainerToCurrentWindow(param);
			}
		}

		public static void Close()
		{
			// copy list, because a execution may remove the item from the original list
			var list = new List<string>(_popoutWindows.Keys);
			foreach (var keyName in list)
			{
				if (_popoutWindows.ContainsKey(keyName))
					_popoutWindows[keyName].Shutdown();
			}
		}

		/// <summary>
		/// Removes the manager and its pop-in delegate, but leaves any expand delegate registered.
		/// </summary>
		public static void RemoveFromPopList(string keyName)
		{
			if (_popoutWindows.ContainsKey(keyName))
				_popoutWindows.Remove(keyName);
			if (_delegates.ContainsKey(keyName))
				_delegates.Remove(keyName);
		}

		/// <summary>
		/// Expand delegates run once after every control has been popped in, and are then cleared
		/// so a later call does not run them again.
		/// </summary>
		public static void PopInAllControls()
		{
			// copy list, because a unhook may remove the item from the original list
			var list = new List<string>(_popoutWindows.Keys);
			foreach (var keyName in list)
			{
				PopInControl(keyName);
			}

			foreach (var expandDelegate in _expandDelegates.Values)
				expandDelegate();
			_expandDelegates.Clear();
		}
	}
}
