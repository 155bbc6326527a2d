/*
 * Wraps a PowerPoint master COM object and lazily reads its name, text styles, theme font and
 * color schemes, shapes and custom layouts through MasterDefinition. Scalar reads go through
 * TryGet methods that keep a per-property state byte, so the first outcome is remembered and never
 * retried, whether it was a value, a null result or an exception. The wrapper properties build a
 * Cached* object over the raw COM value once, and only after the matching TryGet succeeds. Shapes
 * and custom layouts are walked into lists on first access, and this master is passed to each
 * child. Failures come back as null, not as exceptions.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using OPPT = Microsoft.Office.Interop.PowerPoint;

#pragma warning disable CS0108
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions {
    /// <summary>
    /// Consolidates Master functionality and data
    /// </summary>
    public sealed class CachedMaster : ICachedMaster {
        /// <summary>
        /// The COM master that every read goes through; it is set once in the constructor and never
        /// replaced.
        /// </summary>
        private readonly global::Microsoft.Office.Interop.PowerPoint.Master _element;

        /// <summary>
        /// Fetch state for Name. 0 means not yet read, 1 means read and non-null, and 2 means the
        /// read threw or returned null. The other _state_ fields use the same three values.
        /// </summary>
        private byte _state_Name;

        private string _value_Name;

        private byte _state_TextStyles;

        private global::Microsoft.Office.Interop.PowerPoint.TextStyles _value_TextStyles;

        /// <summary>
        /// Set before the wrapper is built, so the TextStyles property tries only once even when
        /// the fetch fails and _cache_TextStyles stays null.
        /// </summary>
        private bool _cacheBuilt_TextStyles = false;

        private CachedTextStyles _cache_TextStyles;

        private byte _state_FontScheme;

        private global::Microsoft.Office.Core.ThemeFontScheme _value_FontScheme;

        private bool _cacheBuilt_FontScheme = false;

        private CachedFontScheme _cache_FontScheme;

        private byte _state_ColorScheme;

        private global::Microsoft.Office.Core.ThemeColorScheme _value_ColorScheme;

        private bool _cacheBuilt_ColorScheme = false;

        private CachedColorScheme _cache_ColorScheme;

        /// <summary>
        /// Set on the first access of Shapes whether or not the walk succeeds, so a failed walk
        /// leaves _cache_Shapes null for good.
        /// </summary>
        private bool _materialized_Shapes = false;

        private IReadOnlyList<CachedShape> _cache_Shapes;

        private bool _materialized_CustomLayouts = false;

        private IReadOnlyList<CachedCustomLayout> _cache_CustomLayouts;

        /// <summary>
        /// Initializes a new instance of the CachedMaster class.
        /// </summary>
        public CachedMaster(global::Microsoft.Office.Interop.PowerPoint.Master element) {
            // The element is stored as given, without a null check.
            this._element = element;
        }

        /// <summary>
        /// Underlying COM element
        /// </summary>
        public global::Microsoft.Office.Interop.PowerPoint.Master Element {
            get {
                return this._element;
            }
        }

        /// <summary>
        /// Try to fetch the Name
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetName(out string value) {
            // Only the first call reaches COM. Later calls return the stored value and state, so
            // the result does not change for the life of this object.
            if ((this._state_Name == 0)) {
                try {
                    this._value_Name = MasterDefinition.Name(this._element);
                    // A null name counts as failure: the method returns false and hands back null
                    // in value.
                    this._state_Name = ((byte)(((this._value_Name == null) ? 2 : 1)));
                }
                catch (COMException) {
                    // Both catch clauses record the same failed state. The exception is swallowed
                    // and the name is not fetched again.
                    this._state_Name = 2;
                }
                catch (Exception) {
                    this._state_Name = 2;
                }
            }
            value = this._value_Name;
            return (this._state_Name == 1);
        }

        /// <summary>
        /// Gets the Name, or null
        /// </summary>
        public string Name {
            get {
                string value;
                // The boolean result is ignored, so a failed fetch and a missing name both read as
                // null.
                this.TryGetName(out value);
                return value;
            }
        }

        /// <summary>
        /// Try to fetch the TextStyles
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetTextStyles(out global::Microsoft.Office.Interop.PowerPoint.TextStyles value) {
            if ((this._state_TextStyles == 0)) {
                try {
                    this._value_TextStyles = MasterDefinition.TextStyles(this._element);
                    this._state_TextStyles = ((byte)(((this._value_TextStyles == null) ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_TextStyles = 2;
                }
                catch (Exception) {
                    this._state_TextStyles = 2;
                }
            }
            value = this._value_TextStyles;
            return (this._state_TextStyles == 1);
        }

        /// <summary>
        /// Gets the TextStyles, or null
        /// </summary>
        public ICachedTextStyles TextStyles {
            get {
                // Checked and set before the fetch, so a failed fetch is not retried on later
                // reads.
                if ((!this._cacheBuilt_TextStyles)) {
                    this._cacheBuilt_TextStyles = true;
                    global::Microsoft.Office.Interop.PowerPoint.TextStyles tmpVal;
                    // Only a successful fetch yields a wrapper; after a failure the property keeps
                    // returning null.
                    if ((this.TryGetTextStyles(out tmpVal) && (tmpVal != null))) {
                        this._cache_TextStyles = new CachedTextStyles(tmpVal);
                    }
                }
                return this._cache_TextStyles;
            }
        }

        /// <summary>
        /// Try to fetch the FontScheme
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetFontScheme(out global::Microsoft.Office.Core.ThemeFontScheme value) {
            if ((this._state_FontScheme == 0)) {
                try {
                    this._value_FontScheme = MasterDefinition.FontScheme(this._element);
                    this._state_FontScheme = ((byte)(((this._value_FontScheme == null) ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_FontScheme = 2;
                }
                catch (Exception) {
                    this._state_FontScheme = 2;
                }
            }
            value = this._value_FontScheme;
            return (this._state_FontScheme == 1);
        }

        /// <summary>
        /// Gets the FontScheme, or null
        /// </summary>
        public ICachedFontScheme FontScheme {
            get {
                // Same once-only build as TextStyles, over the theme font scheme.
                if ((!this._cacheBuilt_FontScheme)) {
                    this._cacheBuilt_FontScheme = true;
                    global::Microsoft.Office.Core.ThemeFontScheme tmpVal;
                    if ((this.TryGetFontScheme(out tmpVal) && (tmpVal != null))) {
                        this._cache_FontScheme = new CachedFontScheme(tmpVal);
                    }
                }
                return this._cache_FontScheme;
            }
        }

        /// <summary>
        /// Try to fetch the ColorScheme
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetColorScheme(out global::Microsoft.Office.Core.ThemeColorScheme value) {
            if ((this._state_ColorScheme == 0)) {
                try {
                    this._value_ColorScheme = MasterDefinition.ColorScheme(this._element);
                    this._state_ColorScheme = ((byte)(((this._value_ColorScheme == null) ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_ColorScheme = 2;
                }
                catch (Exception) {
                    this._state_ColorScheme = 2;
                }
            }
            value = this._value_ColorScheme;
            return (this._state_ColorScheme == 1);
        }

        /// <summary>
        /// Gets the ColorScheme, or null
        /// </summary>
        public ICachedColorScheme ColorScheme {
            get {
                // Same once-only build as TextStyles, over the theme color scheme.
                if ((!this._cacheBuilt_ColorScheme)) {
                    this._cacheBuilt_ColorScheme = true;
                    global::Microsoft.Office.Core.ThemeColorScheme tmpVal;
                    if ((this.TryGetColorScheme(out tmpVal) && (tmpVal != null))) {
                        this._cache_ColorScheme = new CachedColorScheme(tmpVal);
                    }
                }
                return this._cache_ColorScheme;
            }
        }

        /// <summary>
        /// Gets the Shapes, or null
        /// </summary>
        public IReadOnlyList<ICachedShape> Shapes {
            get {
                if ((!this._materialized_Shapes)) {
                    // Marked before the try, so an exception during the walk is not retried and
                    // Shapes stays null.
                    this._materialized_Shapes = true;
                    try {
                        var tmpEnum = MasterDefinition.Shapes(this._element);
                        if ((tmpEnum != null)) {
                            var tmpList = new List<CachedShape>();
                            // Null children are skipped, so the list can be shorter than the COM
                            // collection.
                            foreach (var tmpChild in tmpEnum) {
                                if ((tmpChild != null)) {
                                    // Each shape receives this master as its third constructor
                                    // argument and null for the other context slots.
                                    tmpList.Add(new CachedShape(tmpChild, null, this, null, null));
                                }
                            }
                            // Assigned only after the whole walk finishes. If an exception
                            // interrupts the walk, the partly filled list is dropped and the
                            // property returns null.
                            this._cache_Shapes = tmpList;
                        }
                    }
                    catch (COMException) {
                    }
                    catch (Exception) {
                    }
                }
                // Null means the walk failed or the helper returned no enumeration. An empty list
                // means the walk succeeded but found no non-null shapes.
                return this._cache_Shapes;
            }
        }

        /// <summary>
        /// Gets the CustomLayouts, or null
        /// </summary>
        public IReadOnlyList<ICachedCustomLayout> CustomLayouts {
            get {
                if ((!this._materialized_CustomLayouts)) {
                    // Same once-only walk as Shapes, over the master's custom layouts.
                    this._materialized_CustomLayouts = true;
                    try {
                        var tmpEnum = MasterDefinition.CustomLayouts(this._element);
                        if ((tmpEnum != null)) {
                            var tmpList = new List<CachedCustomLayout>();
                            foreach (var tmpChild in tmpEnum) {
                                if ((tmpChild != null)) {
                                    // Each layout is built with this master as its second
                                    // argument.
                                    tmpList.Add(new CachedCustomLayout(tmpChild, this));
                                }
                            }
                            // As with Shapes, the list is kept only when the loop completes
                            // without an exception.
                            this._cache_CustomLayouts = tmpList;
                        }
                    }
                    catch (COMException) {
                    }
                    catch (Exception) {
                    }
                }
                return this._cache_CustomLayouts;
            }
        }
    }
}
