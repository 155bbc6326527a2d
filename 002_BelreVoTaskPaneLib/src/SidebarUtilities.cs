using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Security;
using System.Security.Permissions;
using System.Threading;
using System.Windows;
using System.Windows.Threading;
using BelreVo.Utilities.Atlas;
using BelreVo.Interop.OnlineComponentsAPI;
using System.Windows.Media;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.TaskPane.Lib
{
	/// <summary>
	/// Utilities for Task Pane
	/// </summary>
	public static class SidebarUtilities
	{
		/// <summary>
		/// Message counter for DebugMsg; not thread-safe, so numbers can repeat under concurrent
		/// calls.
		/// </summary>
		private static int _count = 0;

		// This is lazy loaded on demand.
		private static bool? _isNet45OrNewer;

		#region public methods

		/// <summary>
		/// Get walk the call stack to get the method you are looking for. 
		/// </summary>
		/// <param name="stackFrameIndex">The stack to return (1 is the method that called GetMethodBase then that methods caller passed as 2)</param>
		/// <returns>The MethodBase of the stack frame you are interested in.</returns>
		public static MethodBase GetMethodBase(int stackFrameIndex)
		{
			var trace = new StackTrace();
			// Clamps an out-of-range index to the outermost frame; a negative index is not clamped
			// and GetFrame returns null for it, so GetMethod throws.
			if (stackFrameIndex > trace.FrameCount - 1 && trace.FrameCount > 0)
				stackFrameIndex = trace.FrameCount - 1;

			var frame = trace.GetFrame(stackFrameIndex);

			return frame.GetMethod();
		}
		/// <summary>Get the machine name calling</summary>
		/// <returns>The machine name calling this</returns>
		public static string GetMachineName()
		{
			return Environment.MachineName;
		}

		public static string AssemblyPath(System.Reflection.Assembly a)
		{
			// Fails for assemblies loaded from memory, whose Location is empty.
			return Path.GetDirectoryName(a.Location); 
		}

		/// <summary>
		/// Case insensitive.  Returns the first instance if there are multiple matches.
		/// </summary>
		public static string RemoveFirstOccurrence(string target, string searchFor)
		{
			return ReplaceFirstOccurrence(target, searchFor, "");
		}

		/// <summary>
		/// Case insensitive.  Returns the first instance if there are multiple matches.
		/// </summary>
		public static string ReplaceFirstOccurrence(string target, string searchFor, string replaceWith)
		{
			// Example: ("FooBarBar", "bar", "X") gives "FooXBar". An empty searchFor matches at 0
			// and just prepends replaceWith.
			var idx = target.IndexOf(searchFor, StringComparison.OrdinalIgnoreCase);

			// Check to see if not found
			if (idx == -1)
				return target;

			// Build a string, disregarding searchFor.
			string result = idx > 0 ? target.Substring(0, idx) : "";
			result += replaceWith;
			if ((idx + searchFor.Length) < target.Length)
				result += target.Substring(idx + searchFor.Length);

			return result;
		}

		/// <summary>
		/// WriteLine to the Output Window in VS
		/// </summary>
		public static void DebugMsg(string msg)
		{
			TPLogger.WriteToVisualStudio(String.Format("[{0:000}] {1}", _count++, msg));
		}

		#endregion

		/// <summary>
		/// Finds a parent of an element of a specified type
		/// </summary>
		public static T FindParent<T>(DependencyObject child) where T : DependencyObject
		{

			//get parent item
			DependencyObject parentObject = VisualTreeHelper.GetParent(child);

			//we've reached the end of the tree
			if (parentObject == null) return null;

			//check if the parent matches the type we're looking for
			T parent = parentObject as T;
			// Returns the nearest matching ancestor in the visual tree, or null at the root.
			if (parent != null)
			{
				return parent;
			}
			else
			{
				//use recursion to proceed with next level
				return FindParent<T>(parentObject);
			}
		}

		private static Assembly LoadFromWithEvidence(string assem)
		{
			/**
			 * 4.6 required changes evidence does not exist
			 * https://msdn.microsoft.com/en-us/library/system.reflection.assembly.loadfrom(v=vs.110).aspx
			 */
			return Assembly.UnsafeLoadFrom(assem);
		}

		/// <summary>
		/// Builds a list of class instances in a path that descend from the specified type
		/// </summary>
		public static ArrayList SubclassesInPath(string path, Type type)
		{
			ArrayList retList = new ArrayList();

			TPLogger.Debug("Checking for DLLs that subclass " + type.ToString() + " in path " + path);

			DirectoryInfo parent = new DirectoryInfo(path);
			if (parent.Exists)
			{
				foreach (FileInfo file in parent.GetFiles("*.dll"))
				{
					// Failures for a single file are logged and yield null, so one bad DLL does
					// not stop the scan.
					Object ret = CreateObjThatSubclasses(type, file.FullName);

					if (ret != null)
					{
						retList.Add(ret);
					}
				}
			}
			return retList;
		}


		/// <summary>
		/// This loads the assembly into the current application domain
		/// Then, iterates through all types in the assembly looking for one that subclasses the type specified
		/// It is important that type is in an assembly that is ColcationPolicy shared by both the DLL and the EXE assemblies
		/// http://support.microsoft.com/default.aspx?scid=kb;en-us;828058
		/// </summary>
		public static Object CreateObjThatSubclasses(System.Type type, string DllName)
		{
			Object myObjRef = null;

			try
			{
				TPLogger.Debug("Checking for parent class " + type.ToString() + " in assembly " + DllName);
				Assembly assem = LoadFromWithEvidence(DllName);
				// Only the first matching class is instantiated, and it needs a public
				// parameterless constructor; abstract matches make CreateInstance throw, which is
				// caught below.
				if (assem != null)
					foreach (Type t in assem.GetTypes())
						if (t.IsClass && t.IsSubclassOf(type))
						{
							myObjRef = assem.CreateInstance(t.FullName);
							break;
						}
			}
			catch (Exception e)
			{
				TPLogger.Error("Error dynamically loading library", e);
			}

			return myObjRef;
		}
		/// <summary>
		/// The query the user's when config for an assembly that is in one of those installations. (BelreVo Cloud, BelreVo O2K, Office Add-in)
		/// You provide it with the identifeirString which can either be a guid or a determined injectionheader.  Using an injectionHeader is
		/// denormalizing what is found in the OC file into your product, but the injectionHeader is specifically designed for that purpose.
		/// </summary>
		/// <param name="identifierString">Either a guid to an assembly in Online Components, or an injectionHeader specified in Online Component.</param>
		/// <returns>an assembly that you can create instances if it has the type you want, or reflect that it does.</returns>
		public static Assembly LoadAssemblyFromGuidOrHeader(string identifierString)
		{
			TPLogger.Info("Querying OnlineComponents for assembly " + identifierString);
			
			var config = new ConfigFileClass();
			config.LoadFromUsersCurrentConfig(false);

			var path = config.GetFullPathFromGuid(identifierString);
			if (String.IsNullOrEmpty(path))
			{
				// Thrown instead of returning null, so callers must handle the exception.
				throw new ApplicationException("No OnlineComponents information found for: " + identifierString);
			}

			TPLogger.Info("Attempting to load assembly: " + path);			
			return LoadFromWithEvidence(path);
		}

		/// <summary>
		/// Some events can get fired in a different thread (like the Loc Event for OI Brower) and we need to fix the dispatcher to be on the main thread
		/// http://www.codeproject.com/Articles/372877/Simple-Dispatcher-Over-Engineering
		/// </summary>
		public static void InvokeOnDispatcher(Action action, DispatcherPriority priority)
		{
			// Wraps the action so exceptions are logged inside the dispatcher call rather than
			// escaping into the dispatcher loop.
			Action action1 = delegate {
				try
				{
					// Add in a catch for the handler.  We do not want to catch outside of the dispatcher call in the case that the dispatcher exists.
					action.Invoke();
				}
				catch (Exception e) { TPLogger.Error(e); }
			};

			// Uses the calling thread's dispatcher; a thread without one, such as a background
			// thread, hands the action to the main thread, ignoring priority. With neither the action
			// runs at once and synchronously.
			Dispatcher dispatcher = Dispatcher.FromThread(Thread.CurrentThread);
			if (dispatcher == null && MainThread.IsReady)
				MainThread.Post(o => action1.Invoke());
			else if (dispatcher == null)
			{
				action1.Invoke();
				TPLogger.Warn("No dispatcher found");
			}
			else
				dispatcher.BeginInvoke(priority, action1);
		}

		public static void AllowSetForegroundWindow()
		{
			try
			{
				WinApi.AllowSetForegroundWindow(WinApi.ASFW_ANY);
			}
			catch (Exception e) { TPLogger.Error(e); }
		}


		/// <summary>
		/// Note this is a fast check, but will only be correct when in the current test environment as we will backport (possibly) to .net 3.51
		/// </summary>
		public static bool IsNet45OrNewer()
		{
			// Check to see when there is a value, and just return it. 
			try
			{
				if (_isNet45OrNewer.HasValue)
					return _isNet45OrNewer.GetValueOrDefault();

				// The probed type exists only from .NET 4.5 on; the result is cached, and on an
				// exception it returns false without caching.
				_isNet45OrNewer = System.Type.GetType("System.Reflection.ReflectionContext", false) != null;

				return _isNet45OrNewer.GetValueOrDefault();
			}
			catch (Exception e)
			{
				TPLogger.Error("Error detecting .NET 4.5 status", e);
				return false;
			}
		}
	}

}
