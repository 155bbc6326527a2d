/*
 * Wraps one paragraph of text held either as an Office TextRange2 or as a PowerPoint TextRange. It
 * exposes the paragraph's text, start position, length, bounding box, paragraph format, default
 * run format and runs. Each constructor sets only one of the two elements, and every read tries
 * _element_0 first, falls back to _element_1, and calls the ParagraphDefinition overload for that
 * type. Scalar values use a TryGet pattern with a per-property state byte, so COM is queried at
 * most once and a failure or null result is remembered as null. The format wrappers and the run
 * list are built once on first access, and each run receives this paragraph, the parent text frame
 * and its position.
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
    /// Consolidates Paragraph functionality and data
    /// </summary>
    public sealed class CachedParagraph : ICachedParagraph {
        /// <summary>
        /// Set only by the TextRange2 constructor; null when the paragraph was built from a
        /// PowerPoint TextRange.
        /// </summary>
        private readonly global::Microsoft.Office.Core.TextRange2 _element_0;

        /// <summary>
        /// Set only by the TextRange constructor. Reads use it only when _element_0 is null.
        /// </summary>
        private readonly global::Microsoft.Office.Interop.PowerPoint.TextRange _element_1;

        /// <summary>
        /// Context supplied by whoever creates the paragraph. It is not read from COM, and it is
        /// passed on to each run.
        /// </summary>
        private readonly ICachedTextFrame _ctx_parentTextFrame;

        /// <summary>
        /// Position within the parent collection as given by the creator; null when none was
        /// passed.
        /// </summary>
        private readonly Nullable<int> _ctx_index;

        /// <summary>
        /// Fetch state: 0 unread, 1 read with a non-null value, 2 read failed or returned null. The
        /// other _state_ fields follow the same rule.
        /// </summary>
        private byte _state_Text;

        private string _value_Text;

        private byte _state_Start;

        private Nullable<int> _value_Start;

        private byte _state_Length;

        private Nullable<int> _value_Length;

        private byte _state_BoundLeft;

        private Nullable<float> _value_BoundLeft;

        private byte _state_BoundTop;

        private Nullable<float> _value_BoundTop;

        private byte _state_BoundHeight;

        private Nullable<float> _value_BoundHeight;

        private byte _state_BoundWidth;

        private Nullable<float> _value_BoundWidth;

        /// <summary>
        /// Set on the first access of ParagraphFormat, so the wrapper is attempted once even if
        /// that attempt fails.
        /// </summary>
        private bool _cacheBuilt_ParagraphFormat = false;

        private CachedParagraphFormat _cache_ParagraphFormat;

        private bool _cacheBuilt_DefaultRunFormat = false;

        private CachedRunFormat _cache_DefaultRunFormat;

        /// <summary>
        /// Set on the first access of Runs, so the run list is walked at most once.
        /// </summary>
        private bool _materialized_Runs = false;

        private IReadOnlyList<CachedRun> _cache_Runs;

        /// <summary>
        /// Initializes a new instance of the CachedParagraph class.
        /// </summary>
        public CachedParagraph(global::Microsoft.Office.Core.TextRange2 e0, 
                    ICachedTextFrame parentTextFrame = null, Nullable<int> index = new Nullable<int>()) {
            // Only _element_0 is assigned and _element_1 stays null, so every getter takes the
            // TextRange2 branch.
            this._element_0 = e0;
            this._ctx_parentTextFrame = parentTextFrame;
            // The default argument gives a null index, not zero.
            this._ctx_index = index;
        }

        /// <summary>
        /// Initializes a new instance of the CachedParagraph class.
        /// </summary>
        public CachedParagraph(global::Microsoft.Office.Interop.PowerPoint.TextRange e0, 
                    ICachedTextFrame parentTextFrame = null, Nullable<int> index = new Nullable<int>()) {
            // The two constructors differ only in element type, so overload resolution decides
            // which element is set.
            this._element_1 = e0;
            this._ctx_parentTextFrame = parentTextFrame;
            this._ctx_index = index;
        }

        /// <summary>
        /// The containing TextFrame
        /// </summary>
        public ICachedTextFrame ParentTextFrame {
            get {
                return this._ctx_parentTextFrame;
            }
        }

        /// <summary>
        /// Item index within parent collection
        /// </summary>
        public Nullable<int> Index {
            get {
                return this._ctx_index;
            }
        }

        /// <summary>
        /// Try to fetch the Text
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetText(out string value) {
            // Only the first call queries COM. The outcome, success or failure, is kept for the
            // life of this object.
            if ((this._state_Text == 0)) {
                try {
                    // _element_0 takes priority. Since each constructor sets just one element, the
                    // branch taken follows the constructor that was used.
                    if ((this._element_0 != null)) {
                        this._value_Text = ParagraphDefinition.Text(this._element_0);
                    }
                    else if ((this._element_1 != null)) {
                        this._value_Text = ParagraphDefinition.Text(this._element_1);
                    }
                    else {
                        // Reached when the constructor was given a null element. The null then
                        // records state 2, like any failed read.
                        this._value_Text = null;
                    }
                    this._state_Text = ((byte)(((this._value_Text == null) ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_Text = 2;
                }
                catch (Exception) {
                    this._state_Text = 2;
                }
            }
            value = this._value_Text;
            // True only for state 1. False covers both an exception and a null text, and value is
            // null in both cases.
            return (this._state_Text == 1);
        }

        /// <summary>
        /// Gets the Text, or null
        /// </summary>
        public string Text {
            get {
                string value;
                // The success flag is dropped; a missing or unreadable text reads as null.
                this.TryGetText(out value);
                return value;
            }
        }

        /// <summary>
        /// Try to fetch the Start
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetStart(out Nullable<int> value) {
            if ((this._state_Start == 0)) {
                try {
                    if ((this._element_0 != null)) {
                        this._value_Start = ParagraphDefinition.Start(this._element_0);
                    }
                    else if ((this._element_1 != null)) {
                        this._value_Start = ParagraphDefinition.Start(this._element_1);
                    }
                    else {
                        // With no element the start stays null, and the read counts as failed.
                        this._value_Start = default(Nullable<int>);
                    }
                    // A start of 0 is still a valid value and gives state 1; only null means
                    // failure.
                    this._state_Start = ((byte)(((this._value_Start == null) ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_Start = 2;
                }
                catch (Exception) {
                    this._state_Start = 2;
                }
            }
            value = this._value_Start;
            return (this._state_Start == 1);
        }

        /// <summary>
        /// Gets the Start, or null
        /// </summary>
        public Nullable<int> Start {
            get {
                Nullable<int> value;
                this.TryGetStart(out value);
                return value;
            }
        }

        /// <summary>
        /// Try to fetch the Length
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetLength(out Nullable<int> value) {
            if ((this._state_Length == 0)) {
                try {
                    if ((this._element_0 != null)) {
                        this._value_Length = ParagraphDefinition.Length(this._element_0);
                    }
                    else if ((this._element_1 != null)) {
                        this._value_Length = ParagraphDefinition.Length(this._element_1);
                    }
                    else {
                        // With no element the length stays null, and the read counts as failed.
                        this._value_Length = default(Nullable<int>);
                    }
                    // A length of 0 is still a success, because only null is treated as failure.
                    this._state_Length = ((byte)(((this._value_Length == null) ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_Length = 2;
                }
                catch (Exception) {
                    this._state_Length = 2;
                }
            }
            value = this._value_Length;
            return (this._state_Length == 1);
        }

        /// <summary>
        /// Gets the Length, or null
        /// </summary>
        public Nullable<int> Length {
            get {
                Nullable<int> value;
                this.TryGetLength(out value);
                // Null when the length could not be read.
                return value;
            }
        }

        /// <summary>
        /// Try to fetch the BoundLeft
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetBoundLeft(out Nullable<float> value) {
            if ((this._state_BoundLeft == 0)) {
                try {
                    if ((this._element_0 != null)) {
                        // The four bounds are each fetched by a separate call and cached
                        // independently, so one can succeed while another fails.
                        this._value_BoundLeft = ParagraphDefinition.BoundLeft(this._element_0);
                    }
                    else if ((this._element_1 != null)) {
                        this._value_BoundLeft = ParagraphDefinition.BoundLeft(this._element_1);
                    }
                    else {
                        this._value_BoundLeft = default(Nullable<float>);
                    }
                    this._state_BoundLeft = ((byte)(((this._value_BoundLeft == null) 
                                    ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_BoundLeft = 2;
                }
                catch (Exception) {
                    this._state_BoundLeft = 2;
                }
            }
            value = this._value_BoundLeft;
            // True only when the left bound was read as a non-null value.
            return (this._state_BoundLeft == 1);
        }

        /// <summary>
        /// Gets the BoundLeft, or null
        /// </summary>
        public Nullable<float> BoundLeft {
            get {
                Nullable<float> value;
                this.TryGetBoundLeft(out value);
                return value;
            }
        }

        /// <summary>
        /// Try to fetch the BoundTop
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetBoundTop(out Nullable<float> value) {
            if ((this._state_BoundTop == 0)) {
                try {
                    if ((this._element_0 != null)) {
                        // Same element preference as the other bounds: TextRange2 first, then
                        // TextRange.
                        this._value_BoundTop = ParagraphDefinition.BoundTop(this._element_0);
                    }
                    else if ((this._element_1 != null)) {
                        this._value_BoundTop = ParagraphDefinition.BoundTop(this._element_1);
                    }
                    else {
                        this._value_BoundTop = default(Nullable<float>);
                    }
                    this._state_BoundTop = ((byte)(((this._value_BoundTop == null) 
                                    ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_BoundTop = 2;
                }
                catch (Exception) {
                    this._state_BoundTop = 2;
                }
            }
            value = this._value_BoundTop;
            return (this._state_BoundTop == 1);
        }

        /// <summary>
        /// Gets the BoundTop, or null
        /// </summary>
        public Nullable<float> BoundTop {
            get {
                Nullable<float> value;
                this.TryGetBoundTop(out value);
                return value;
            }
        }

        /// <summary>
        /// Try to fetch the BoundHeight
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetBoundHeight(out Nullable<float> value) {
            if ((this._state_BoundHeight == 0)) {
                try {
                    if ((this._element_0 != null)) {
                        // Fetched through the TextRange2 overload when that element is set.
                        this._value_BoundHeight = 
                                        ParagraphDefinition.BoundHeight(this._element_0);
                    }
                    else if ((this._element_1 != null)) {
                        this._value_BoundHeight = 
                                        ParagraphDefinition.BoundHeight(this._element_1);
                    }
                    else {
                        this._value_BoundHeight = default(Nullable<float>);
                    }
                    this._state_BoundHeight = ((byte)(((this._value_BoundHeight == null) 
                                    ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_BoundHeight = 2;
                }
                catch (Exception) {
                    this._state_BoundHeight = 2;
                }
            }
            value = this._value_BoundHeight;
            // False after an exception, a null result or a missing element.
            return (this._state_BoundHeight == 1);
        }

        /// <summary>
        /// Gets the BoundHeight, or null
        /// </summary>
        public Nullable<float> BoundHeight {
            get {
                Nullable<float> value;
                this.TryGetBoundHeight(out value);
                return value;
            }
        }

        /// <summary>
        /// Try to fetch the BoundWidth
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetBoundWidth(out Nullable<float> value) {
            if ((this._state_BoundWidth == 0)) {
                try {
                    if ((this._element_0 != null)) {
                        // Last of the four bounds; it follows the same once-only rule.
                        this._value_BoundWidth = ParagraphDefinition.BoundWidth(this._element_0);
                    }
                    else if ((this._element_1 != null)) {
                        this._value_BoundWidth = 
                                        ParagraphDefinition.BoundWidth(this._element_1);
                    }
                    else {
                        this._value_BoundWidth = default(Nullable<float>);
                    }
                    this._state_BoundWidth = ((byte)(((this._value_BoundWidth == null) 
                                    ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_BoundWidth = 2;
                }
                catch (Exception) {
                    this._state_BoundWidth = 2;
                }
            }
            value = this._value_BoundWidth;
            return (this._state_BoundWidth == 1);
        }

        /// <summary>
        /// Gets the BoundWidth, or null
        /// </summary>
        public Nullable<float> BoundWidth {
            get {
                Nullable<float> value;
                this.TryGetBoundWidth(out value);
                return value;
            }
        }

        /// <summary>
        /// Gets the ParagraphFormat, or null
        /// </summary>
        public ICachedParagraphFormat ParagraphFormat {
            get {
                if ((!this._cacheBuilt_ParagraphFormat)) {
                    // Marked before the fetch, so an exception or null result leaves
                    // ParagraphFormat null without a retry.
                    this._cacheBuilt_ParagraphFormat = true;
                    if ((this._element_0 != null)) {
                        // Each branch has its own try block. An exception in the helper or in the
                        // wrapper constructor is swallowed and the cache stays null.
                        try {
                            var tmpChild = ParagraphDefinition.ParagraphFormat(this._element_0);
                            if ((tmpChild != null)) {
                                this._cache_ParagraphFormat = new CachedParagraphFormat(tmpChild);
                            }
                        }
                        catch (COMException) {
                        }
                        catch (Exception) {
                        }
                    }
                    else if ((this._element_1 != null)) {
                        // Used only when no TextRange2 was given; the TextRange overload supplies
                        // the format.
                        try {
                            var tmpChild = ParagraphDefinition.ParagraphFormat(this._element_1);
                            if ((tmpChild != null)) {
                                this._cache_ParagraphFormat = 
                                                new CachedParagraphFormat(tmpChild);
                            }
                        }
                        catch (COMException) {
                        }
                        catch (Exception) {
                        }
                    }
                }
                // Returns the cached wrapper or null. The raw format object is not exposed.
                return this._cache_ParagraphFormat;
            }
        }

        /// <summary>
        /// Gets the DefaultRunFormat, or null
        /// </summary>
        public ICachedRunFormat DefaultRunFormat {
            get {
                if ((!this._cacheBuilt_DefaultRunFormat)) {
                    // Same once-only build as ParagraphFormat, using
                    // ParagraphDefinition.DefaultRunFormat for whichever element is set.
                    this._cacheBuilt_DefaultRunFormat = true;
                    if ((this._element_0 != null)) {
                        try {
                            var tmpChild = ParagraphDefinition.DefaultRunFormat(this._element_0);
                            if ((tmpChild != null)) {
                                this._cache_DefaultRunFormat = new CachedRunFormat(tmpChild);
                            }
                        }
                        catch (COMException) {
                        }
                        catch (Exception) {
                        }
                    }
                    else if ((this._element_1 != null)) {
                        try {
                            var tmpChild = ParagraphDefinition.DefaultRunFormat(this._element_1);
                            if ((tmpChild != null)) {
                                this._cache_DefaultRunFormat = new CachedRunFormat(tmpChild);
                            }
                        }
                        catch (COMException) {
                        }
                        catch (Exception) {
                        }
                    }
                }
                // Null when neither element is set or the fetch failed.
                return this._cache_DefaultRunFormat;
            }
        }

        /// <summary>
        /// Gets the Runs, or null
        /// </summary>
        public IReadOnlyList<ICachedRun> Runs {
            get {
                if ((!this._materialized_Runs)) {
                    // Marked before the walk, so a failure leaves Runs null and is not retried.
                    this._materialized_Runs = true;
                    try {
                        // Counts positions in the source collection, null entries included, so run
                        // indexes follow the source and not the filtered list.
                        int tmpItemIdx = 0;
                        if ((this._element_0 != null)) {
                            var tmpArr = ParagraphDefinition.Runs(this._element_0);
                            if ((tmpArr != null)) {
                                var tmpList = new List<CachedRun>();
                                foreach (var tmpChild in tmpArr) {
                                    if ((tmpChild != null)) {
                                        // Each run gets this paragraph, the parent text frame
                                        // passed to this paragraph's constructor, and its source
                                        // position.
                                        tmpList.Add(new CachedRun(tmpChild, this, this.ParentTextFrame, 
                                                        tmpItemIdx));
                                    }
                                    // Incremented even for skipped nulls. For children [a, null,
                                    // b], the runs get indexes 0 and 2 while the list holds two
                                    // items.
                                    tmpItemIdx = (tmpItemIdx + 1);
                                }
                                // Stored only after the loop completes, so an exception during the
                                // walk drops the partial list and Runs returns null.
                                this._cache_Runs = tmpList;
                            }
                        }
                        else if ((this._element_1 != null)) {
                            // Same walk over the PowerPoint TextRange. The counter still starts at
                            // 0 because only one branch runs.
                            var tmpArr = ParagraphDefinition.Runs(this._element_1);
                            if ((tmpArr != null)) {
                                var tmpList = new List<CachedRun>();
                                foreach (var tmpChild in tmpArr) {
                                    if ((tmpChild != null)) {
                                        tmpList.Add(new CachedRun(tmpChild, this, this.ParentTextFrame, 
                                                        tmpItemIdx));
                                    }
                                    tmpItemIdx = (tmpItemIdx + 1);
                                }
                                // As in the TextRange2 branch, the list is kept only after a
                                // complete walk.
                                this._cache_Runs = tmpList;
                            }
                        }
                    }
                    catch (COMException) {
                    }
                    catch (Exception) {
                    }
                }
                // Null means there was no element, the walk failed, or the helper returned no
                // collection. An empty list means the walk succeeded but found no non-null runs.
                return this._cache_Runs;
            }
        }
    }
}
#pragma warning restore CS0108
