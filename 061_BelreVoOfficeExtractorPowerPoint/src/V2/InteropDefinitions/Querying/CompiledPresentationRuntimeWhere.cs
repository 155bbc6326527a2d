/*
 * Turns a deserialized PresentationRuntimeWhere tree into a fixed matcher and tests cached
 * presentation runtime data against it. From walks the query once. It wraps each string predicate
 * in CompiledStringPredicate, keeps the bool predicates as given, and recurses into the
 * application, slide-show window, window and logical nodes. Matches applies every condition that
 * is set, in a fixed order, and returns false at the first one that fails, so a node with nothing
 * set matches anything. MatchesIndex checks only the logical children against a position, the same
 * way Matches uses it on the window filter.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	public sealed class CompiledPresentationRuntimeWhere
	{
		/// <summary>
		/// Each field is null when the query left that condition out, and Matches skips a null
		/// field instead of failing on it.
		/// </summary>
		private readonly CompiledStringPredicate _openPresentationId;
		private readonly CompiledStringPredicate _name;
		private readonly BoolPredicate _saved;
		private readonly BoolPredicate _readOnly;
		private readonly CompiledApplicationWhere _application;
		private readonly CompiledSlideShowWindowWhere _slideShowWindow;
		private readonly CompiledWindowWhere _windows;
		/// <summary>
		/// _or and _and hold the compiled children in the same order as the query arrays, and any
		/// null entries are kept but ignored during evaluation.
		/// </summary>
		private readonly CompiledPresentationRuntimeWhere[] _or;
		private readonly CompiledPresentationRuntimeWhere[] _and;
		private readonly CompiledPresentationRuntimeWhere _not;
		private CompiledPresentationRuntimeWhere(CompiledStringPredicate openPresentationId, CompiledStringPredicate name, BoolPredicate saved, BoolPredicate readOnly, CompiledApplicationWhere application, CompiledSlideShowWindowWhere slideShowWindow, CompiledWindowWhere windows, CompiledPresentationRuntimeWhere[] or, CompiledPresentationRuntimeWhere[] and, CompiledPresentationRuntimeWhere not)
		{
			_openPresentationId = openPresentationId;
			_name = name;
			_saved = saved;
			_readOnly = readOnly;
			_application = application;
			_slideShowWindow = slideShowWindow;
			_windows = windows;
			_or = or;
			_and = and;
			_not = not;
		}
		/// <summary>
		/// Returns null for a null query. Because From is called again on every $or, $and and $not
		/// entry, a null entry stays null in the compiled arrays.
		/// </summary>
		public static CompiledPresentationRuntimeWhere From(PresentationRuntimeWhere where)
		{
			if (where == null) return null;
			return new CompiledPresentationRuntimeWhere(where.OpenPresentationId == null ? null : new CompiledStringPredicate(where.OpenPresentationId), where.Name == null ? null : new CompiledStringPredicate(where.Name), where.Saved, where.ReadOnly, CompiledApplicationWhere.From(where.Application), CompiledSlideShowWindowWhere.From(where.SlideShowWindow), CompiledWindowWhere.From(where.Windows), where.Or == null ? null : Array.ConvertAll(where.Or, w => From(w)), where.And == null ? null : Array.ConvertAll(where.And, w => From(w)), From(where.Not));
		}
		/// <summary>
		/// Only $or and $and take part here, while field conditions and $not are not consulted, so
		/// a node without logical children accepts every index. As in Matches, an empty $or array
		/// rejects and an empty $and array accepts.
		/// </summary>
		public bool MatchesIndex(int index)
		{
			if (_or != null)
			{
				var matched = false;
				foreach (var child in _or)
				{
					if (child != null && child.MatchesIndex(index))
					{
						matched = true;
						break;
					}
				}
				if (!matched) return false;
			}
			if (_and != null)
			{
				foreach (var child in _and)
				{
					if (child != null && !child.MatchesIndex(index)) return false;
				}
			}
			return true;
		}
		public bool Matches(ICachedPresentationRuntime cache)
		{
			if (_openPresentationId != null && !_openPresentationId.Matches(cache.OpenPresentationId)) return false;
			if (_name != null && !_name.Matches(cache.Name)) return false;
			if (_saved != null && !_saved.Matches(cache.Saved)) return false;
			if (_readOnly != null && !_readOnly.Matches(cache.ReadOnly)) return false;
			// A nested condition on a missing application fails instead of being skipped, and the
			// same rule holds below for the slide-show window and the window collection.
			if (_application != null)
			{
				var cachedApplication = cache.Application;
				if (cachedApplication == null) return false;
				if (!_application.Matches(cachedApplication)) return false;
			}
			if (_slideShowWindow != null)
			{
				var cachedSlideShowWindow = cache.SlideShowWindow;
				if (cachedSlideShowWindow == null) return false;
				if (!_slideShowWindow.Matches(cachedSlideShowWindow)) return false;
			}
			// Succeeds if any window passes both its position check and its content check. The
			// position i also advances past null entries, so with windows [null, w1] the window w1
			// is tested at index 1.
			if (_windows != null)
			{
				var cachedWindowCollection = cache.Windows;
				if (cachedWindowCollection == null) return false;
				var matched = false;
				var i = 0;
				foreach (var cachedChild in cachedWindowCollection)
				{
					if (cachedChild != null && _windows.MatchesIndex(i) && _windows.Matches(cachedChild))
					{
						matched = true;
						break;
					}
					i += 1;
				}
				if (!matched) return false;
			}
			// At least one non-null child must match, so an empty or all-null $or array rejects
			// the presentation.
			if (_or != null)
			{
				var matched = false;
				foreach (var child in _or)
				{
					if (child != null && child.Matches(cache))
					{
						matched = true;
						break;
					}
				}
				if (!matched) return false;
			}
			// Every non-null child must match, null children are passed over, and an empty array
			// adds no constraint.
			if (_and != null)
			{
				foreach (var child in _and)
				{
					if (child != null && !child.Matches(cache)) return false;
				}
			}
			// $not inverts one subtree, so the presentation fails whenever that subtree matches
			// it.
			if (_not != null && _not.Matches(cache)) return false;
			return true;
		}
	}
}
