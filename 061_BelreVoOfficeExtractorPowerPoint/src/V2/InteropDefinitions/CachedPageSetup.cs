/*
 * Wraps a PowerPoint PageSetup and lazily reads six settings: first slide number, slide width and
 * height, slide size type, and slide and notes orientation. Each value comes from
 * PageSetupDefinition through its own TryGet method, which calls COM at most once and records the
 * outcome in a state byte. The matching property calls TryGet and returns the stored value,
 * discarding the success flag. Every value is nullable, and null stands for a failed read as well
 * as a missing one.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using OPPT = Microsoft.Office.Interop.PowerPoint;

#pragma warning disable CS0108
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions {
    /// <summary>
    /// Consolidates PageSetup functionality and data
    /// </summary>
    public sealed class CachedPageSetup : ICachedPageSetup {
        /// <summary>
        /// The PageSetup that every read goes through; set once in the constructor.
        /// </summary>
        private readonly global::Microsoft.Office.Interop.PowerPoint.PageSetup _element;

        /// <summary>
        /// Fetch state, with the same form for all six properties: 0 unread, 1 read with a value, 2
        /// read failed or produced null.
        /// </summary>
        private byte _state_FirstSlideNumber;

        /// <summary>
        /// Null until a fetch succeeds. After a failed fetch it stays null, so the property returns
        /// null.
        /// </summary>
        private Nullable<int> _value_FirstSlideNumber;

        private byte _state_SlideWidth;

        private Nullable<float> _value_SlideWidth;

        private byte _state_SlideHeight;

        private Nullable<float> _value_SlideHeight;

        private byte _state_SlideSize;

        private Nullable<SlideSizeType> _value_SlideSize;

        private byte _state_SlideOrientation;

        private Nullable<Orientation> _value_SlideOrientation;

        private byte _state_NotesOrientation;

        private Nullable<Orientation> _value_NotesOrientation;

        /// <summary>
        /// Initializes a new instance of the CachedPageSetup class.
        /// </summary>
        public CachedPageSetup(global::Microsoft.Office.Interop.PowerPoint.PageSetup element) {
            this._element = element;
        }

        /// <summary>
        /// Underlying COM element
        /// </summary>
        public global::Microsoft.Office.Interop.PowerPoint.PageSetup Element {
            get {
                return this._element;
            }
        }

        /// <summary>
        /// Try to fetch the FirstSlideNumber
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetFirstSlideNumber(out Nullable<int> value) {
            // Only the first call queries COM. Later calls, including calls after a failure, reuse
            // the stored state.
            if ((this._state_FirstSlideNumber == 0)) {
                try {
                    this._value_FirstSlideNumber = PageSetupDefinition.FirstSlideNumber(this._element);
                    // A null result from the helper is stored as state 2, so TryGet returns false
                    // and value is null.
                    this._state_FirstSlideNumber = ((byte)(((this._value_FirstSlideNumber == null) 
                                    ? 2 : 1)));
                }
                catch (COMException) {
                    // Any exception, from COM or elsewhere, is caught and recorded as a permanent
                    // failure.
                    this._state_FirstSlideNumber = 2;
                }
                catch (Exception) {
                    this._state_FirstSlideNumber = 2;
                }
            }
            value = this._value_FirstSlideNumber;
            return (this._state_FirstSlideNumber == 1);
        }

        /// <summary>
        /// Gets the FirstSlideNumber, or null
        /// </summary>
        public Nullable<int> FirstSlideNumber {
            get {
                Nullable<int> value;
                // The returned flag is not used; callers that need the success flag call
                // TryGetFirstSlideNumber directly.
                this.TryGetFirstSlideNumber(out value);
                return value;
            }
        }

        /// <summary>
        /// Try to fetch the SlideWidth
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetSlideWidth(out Nullable<float> value) {
            if ((this._state_SlideWidth == 0)) {
                try {
                    // The width is cached as first read. A later change to the slide size in
                    // PowerPoint is not seen by this object, because the state is never reset.
                    this._value_SlideWidth = PageSetupDefinition.SlideWidth(this._element);
                    this._state_SlideWidth = ((byte)(((this._value_SlideWidth == null) 
                                    ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_SlideWidth = 2;
                }
                catch (Exception) {
                    this._state_SlideWidth = 2;
                }
            }
            value = this._value_SlideWidth;
            return (this._state_SlideWidth == 1);
        }

        /// <summary>
        /// Gets the SlideWidth, or null
        /// </summary>
        public Nullable<float> SlideWidth {
            get {
                Nullable<float> value;
                this.TryGetSlideWidth(out value);
                return value;
            }
        }

        /// <summary>
        /// Try to fetch the SlideHeight
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetSlideHeight(out Nullable<float> value) {
            if ((this._state_SlideHeight == 0)) {
                try {
                    // Width and height are fetched and cached independently, so one can succeed
                    // while the other fails.
                    this._value_SlideHeight = PageSetupDefinition.SlideHeight(this._element);
                    this._state_SlideHeight = ((byte)(((this._value_SlideHeight == null) 
                                    ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_SlideHeight = 2;
                }
                catch (Exception) {
                    this._state_SlideHeight = 2;
                }
            }
            value = this._value_SlideHeight;
            return (this._state_SlideHeight == 1);
        }

        /// <summary>
        /// Gets the SlideHeight, or null
        /// </summary>
        public Nullable<float> SlideHeight {
            get {
                Nullable<float> value;
                this.TryGetSlideHeight(out value);
                return value;
            }
        }

        /// <summary>
        /// Try to fetch the SlideSize
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetSlideSize(out Nullable<SlideSizeType> value) {
            if ((this._state_SlideSize == 0)) {
                try {
                    // The SlideSizeType value comes from PageSetupDefinition; this method only
                    // caches it and records whether it was non-null.
                    this._value_SlideSize = PageSetupDefinition.SlideSize(this._element);
                    this._state_SlideSize = ((byte)(((this._value_SlideSize == null) ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_SlideSize = 2;
                }
                catch (Exception) {
                    this._state_SlideSize = 2;
                }
            }
            value = this._value_SlideSize;
            return (this._state_SlideSize == 1);
        }

        /// <summary>
        /// Gets the SlideSize, or null
        /// </summary>
        public Nullable<SlideSizeType> SlideSize {
            get {
                Nullable<SlideSizeType> value;
                this.TryGetSlideSize(out value);
                // Returns null for both a failed read and a null result.
                return value;
            }
        }

        /// <summary>
        /// Try to fetch the SlideOrientation
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetSlideOrientation(out Nullable<Orientation> value) {
            if ((this._state_SlideOrientation == 0)) {
                try {
                    // Slide and notes orientations share the Orientation type, but each has its
                    // own state and value fields and is fetched separately.
                    this._value_SlideOrientation = 
                                    PageSetupDefinition.SlideOrientation(this._element);
                    this._state_SlideOrientation = ((byte)(((this._value_SlideOrientation == null) 
                                    ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_SlideOrientation = 2;
                }
                catch (Exception) {
                    this._state_SlideOrientation = 2;
                }
            }
            value = this._value_SlideOrientation;
            // True only when the orientation was read as a non-null value.
            return (this._state_SlideOrientation == 1);
        }

        /// <summary>
        /// Gets the SlideOrientation, or null
        /// </summary>
        public Nullable<Orientation> SlideOrientation {
            get {
                Nullable<Orientation> value;
                this.TryGetSlideOrientation(out value);
                return value;
            }
        }

        /// <summary>
        /// Try to fetch the NotesOrientation
        /// </summary>
        /// <returns>True if value was obtained</returns>
        public bool TryGetNotesOrientation(out Nullable<Orientation> value) {
            if ((this._state_NotesOrientation == 0)) {
                try {
                    // Fetched through its own helper call. A failure here does not affect the
                    // cached slide orientation.
                    this._value_NotesOrientation = 
                                    PageSetupDefinition.NotesOrientation(this._element);
                    this._state_NotesOrientation = ((byte)(((this._value_NotesOrientation == null) 
                                    ? 2 : 1)));
                }
                catch (COMException) {
                    this._state_NotesOrientation = 2;
                }
                catch (Exception) {
                    this._state_NotesOrientation = 2;
                }
            }
            value = this._value_NotesOrientation;
            return (this._state_NotesOrientation == 1);
        }

        /// <summary>
        /// Gets the NotesOrientation, or null
        /// </summary>
        public Nullable<Orientation> NotesOrientation {
            get {
                Nullable<Orientation> value;
                this.TryGetNotesOrientation(out value);
                // Null when the notes orientation could not be read.
                return value;
            }
        }
    }
}
