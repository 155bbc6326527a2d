/*
 * Evaluates a compiled presentation filter against a cached presentation. From turns a
 * deserialized PresentationWhere into an immutable tree. It compiles each sub-filter and each $or,
 * $and and $not child recursively, and leaves null wherever the query left a part out. Matches
 * checks the single-valued parts, then the collection parts, then the logical children, and
 * returns false at the first failing test, so a null field places no constraint. MatchesIndex
 * tests a position number against the $or and $and children only.
 */
using System;
using System.Runtime.CompilerServices;
using BelreVo.Containers;
using BelreVo.OfficeExtractor.PowerPoint.Core.Data;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Caching;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	/// <summary>
	/// Every field is readonly and set only by the private constructor, so instances come only from
	/// From and never change afterwards.
	/// </summary>
	public sealed class CompiledPresentationWhere
	{
		// Private fields
		private readonly CompiledPresentationSourceWhere _source;
		private readonly CompiledPresentationRuntimeWhere _runtime;
		private readonly CompiledMasterWhere _notesMaster;
		private readonly CompiledPageSetupWhere _pageSetup;
		private readonly CompiledSlideShowSettingsWhere _slideShowSettings;
		private readonly CompiledTagWhere _tags;
		private readonly CompiledExtraColorWhere _extraColors;
		private readonly CompiledSlideWhere _slides;
		private readonly CompiledDesignWhere _designs;
		private readonly CompiledSectionWhere _sections;
		private readonly CompiledDocumentPropertyWhere _builtInDocumentProperties;
		private readonly CompiledPresentationFontWhere _fonts;
		private readonly CompiledDocumentPropertyWhere _customDocumentProperties;
		/// <summary>
		/// An entry in _or or _and is null when the source array held null at that position, and
		/// both matching methods skip such entries.
		/// </summary>
		private readonly CompiledPresentationWhere[] _or;
		private readonly CompiledPresentationWhere[] _and;
		private readonly CompiledPresentationWhere _not;

		// Private constructor
		private CompiledPresentationWhere(CompiledPresentationSourceWhere source, CompiledPresentationRuntimeWhere runtime, CompiledMasterWhere notesMaster, CompiledPageSetupWhere pageSetup, CompiledSlideShowSettingsWhere slideShowSettings, CompiledTagWhere tags, CompiledExtraColorWhere extraColors, CompiledSlideWhere slides, CompiledDesignWhere designs, CompiledSectionWhere sections, CompiledDocumentPropertyWhere builtInDocumentProperties, CompiledPresentationFontWhere fonts, CompiledDocumentPropertyWhere customDocumentProperties, CompiledPresentationWhere[] or, CompiledPresentationWhere[] and, CompiledPresentationWhere not)
		{
			_source = source;
			_runtime = runtime;
			_notesMaster = notesMaster;
			_pageSetup = pageSetup;
			_slideShowSettings = slideShowSettings;
			_tags = tags;
			_extraColors = extraColors;
			_slides = slides;
			_designs = designs;
			_sections = sections;
			_builtInDocumentProperties = builtInDocumentProperties;
			_fonts = fonts;
			_customDocumentProperties = customDocumentProperties;
			_or = or;
			_and = and;
			_not = not;
		}

		// Public static methods
		public static CompiledPresentationWhere From(PresentationWhere where)
		{
			// A missing filter compiles to null, which the matching code treats as no constraint;
			// the recursive calls below rely on this for absent sub-filters and an absent $not.
			if (where == null) { return null; }

			// Array.ConvertAll keeps length and order, so a null entry in where.Or or where.And
			// becomes a null compiled entry at the same position.
			return new CompiledPresentationWhere(CompiledPresentationSourceWhere.From(where.Source), CompiledPresentationRuntimeWhere.From(where.Runtime), CompiledMasterWhere.From(where.NotesMaster), CompiledPageSetupWhere.From(where.PageSetup), CompiledSlideShowSettingsWhere.From(where.SlideShowSettings), CompiledTagWhere.From(where.Tags), CompiledExtraColorWhere.From(where.ExtraColors), CompiledSlideWhere.From(where.Slides), CompiledDesignWhere.From(where.Designs), CompiledSectionWhere.From(where.Sections), CompiledDocumentPropertyWhere.From(where.BuiltInDocumentProperties), CompiledPresentationFontWhere.From(where.Fonts), CompiledDocumentPropertyWhere.From(where.CustomDocumentProperties), where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null, where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null, From(where.Not));
		}

		// Public methods
		public bool MatchesIndex(Int32 index)
		{
			// At least one non-null $or child must accept the index; an empty $or array, or one
			// holding only nulls, rejects every index.
			if (_or != null)
			{
				var matched = false;
				foreach (var compiledWhere in _or)
				{
					if (compiledWhere != null && compiledWhere.MatchesIndex(index))
					{
						matched = true;
						break;
					}
				}
				if (!matched) { return false; }
			}

			// Every non-null $and child must accept the index; null entries are skipped and an
			// empty $and array accepts.
			if (_and != null)
			{
				foreach (var compiledWhere in _and)
				{
					if (compiledWhere != null && !compiledWhere.MatchesIndex(index))
					{
						return false;
					}
				}
			}

			// Nothing here tests the index itself, so a filter with neither $or nor $and accepts
			// every index.
			return true;
		}

		public bool Matches(ICachedPresentation cache)
		{
			// Each single-valued part is checked only when it is filtered; a filtered part whose
			// cached value is null fails the whole match rather than being skipped.
			if (_source != null)
			{
				var value = cache.Source;
				if (value == null) { return false; }
				if (!_source.Matches(value)) { return false; }
			}

			if (_runtime != null)
			{
				var value = cache.Runtime;
				if (value == null) { return false; }
				if (!_runtime.Matches(value)) { return false; }
			}

			if (_notesMaster != null)
			{
				var value = cache.NotesMaster;
				if (value == null) { return false; }
				if (!_notesMaster.Matches(value)) { return false; }
			}

			if (_pageSetup != null)
			{
				var value = cache.PageSetup;
				if (value == null) { return false; }
				if (!_pageSetup.Matches(value)) { return false; }
			}

			if (_slideShowSettings != null)
			{
				var value = cache.SlideShowSettings;
				if (value == null) { return false; }
				if (!_slideShowSettings.Matches(value)) { return false; }
			}

			// A filtered collection needs at least one non-null item that passes both the
			// sub-filter's position test and its value test; an empty collection fails.
			if (_tags != null)
			{
				var value = cache.Tags;
				if (value == null) { return false; }
                
				var matched = false;
				// index counts every enumerated item, null ones included, so it is the zero-based
				// position in the collection. Example: for items [null, A, B] where only B
				// matches, the null sits at 0, A is tested at 1 and B matches at 2.
				var index = 0;
				foreach (var item in value)
				{
					// MatchesIndex runs before Matches, so an item at a rejected position never
					// gets its value tested.
					if (item != null && _tags.MatchesIndex(index) && _tags.Matches(item))
					{
						matched = true;
						break;
					}
					index++;
				}
                    
				if (!matched) { return false; }
			}

			if (_extraColors != null)
			{
				var value = cache.ExtraColors;
				if (value == null) { return false; }
                
				var matched = false;
				var index = 0;
				foreach (var item in value)
				{
					if (item != null && _extraColors.MatchesIndex(index) && _extraColors.Matches(item))
					{
						matched = true;
						break;
					}
					index++;
				}
                    
				if (!matched) { return false; }
			}

			if (_slides != null)
			{
				var value = cache.Slides;
				if (value == null) { return false; }
                
				var matched = false;
				var index = 0;
				foreach (var item in value)
				{
					if (item != null && _slides.MatchesIndex(index) && _slides.Matches(item))
					{
						matched = true;
						break;
					}
					index++;
				}
                    
				if (!matched) { return false; }
			}

			if (_designs != null)
			{
				var value = cache.Designs;
				if (value == null) { return false; }
                
				var matched = false;
				var index = 0;
				foreach (var item in value)
				{
					if (item != null && _designs.MatchesIndex(index) && _designs.Matches(item))
					{
						matched = true;
						break;
					}
					index++;
				}
                    
				if (!matched) { return false; }
			}

			if (_sections != null)
			{
				var value = cache.Sections;
				if (value == null) { return false; }
                
				var matched = false;
				var index = 0;
				foreach (var item in value)
				{
					if (item != null && _sections.MatchesIndex(index) && _sections.Matches(item))
					{
						matched = true;
						break;
					}
					index++;
				}
                    
				if (!matched) { return false; }
			}

			if (_builtInDocumentProperties != null)
			{
				var value = cache.BuiltInDocumentProperties;
				if (value == null) { return false; }
                
				var matched = false;
				var index = 0;
				foreach (var item in value)
				{
					if (item != null && _builtInDocumentProperties.MatchesIndex(index) && _builtInDocumentProperties.Matches(item))
					{
						matched = true;
						break;
					}
					index++;
				}
                    
				if (!matched) { return false; }
			}

			if (_fonts != null)
			{
				var value = cache.Fonts;
				if (value == null) { return false; }
                
				var matched = false;
				var index = 0;
				foreach (var item in value)
				{
					if (item != null && _fonts.MatchesIndex(index) && _fonts.Matches(item))
					{
						matched = true;
						break;
					}
					index++;
				}
                    
				if (!matched) { return false; }
			}

			if (_customDocumentProperties != null)
			{
				var value = cache.CustomDocumentProperties;
				if (value == null) { return false; }
                
				var matched = false;
				var index = 0;
				foreach (var item in value)
				{
					if (item != null && _customDocumentProperties.MatchesIndex(index) && _customDocumentProperties.Matches(item))
					{
						matched = true;
						break;
					}
					index++;
				}
                    
				if (!matched) { return false; }
			}

			// The logical children run only after every field test has passed, and each receives
			// the whole cache, not a single item.
			if (_or != null)
			{
				var matched = false;
				foreach (var compiledWhere in _or)
				{
					if (compiledWhere != null && compiledWhere.Matches(cache))
					{
						matched = true;
						break;
					}
				}
				// With $or present, an empty or all-null array makes the presentation fail.
				if (!matched) { return false; }
			}

			if (_and != null)
			{
				foreach (var compiledWhere in _and)
				{
					if (compiledWhere != null && !compiledWhere.Matches(cache))
					{
						return false;
					}
				}
			}

			// $not inverts a single child: the presentation fails when that child matches.
			if (_not != null && _not.Matches(cache))
			{
				return false;
			}

			// Every present constraint held; a filter compiled from a query with no parts set
			// matches any presentation.
			return true;
		}
	}
}
