/*
 * Wraps PowerPoint interop objects in lazy caches that read each member at most once. Every
 * wrapper keeps its interop element, and on first access it hands that element to a matching
 * static definition class (PresentationDefinition, PresentationFontDefinition and so on). The
 * result is stored together with a state byte: 0 means not yet read, 1 means a value is present,
 * and 2 means the value was null or the read threw. Exceptions are caught, so a failing COM read
 * looks the same as an absent value. Child objects and collections are wrapped in further Cached*
 * types on first access, and CachedPresentation is the entry point from which the others are
 * reached.
 */
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Raw;
using BelreVo.OfficeExtractor.PowerPoint.Core.Semantics;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// Root wrapper for a presentation. Scalar children go through a TryGet method plus a wrapping
    /// property, and collections are turned into lists once and then kept for the life of this
    /// instance.
    /// </summary>
    public sealed class CachedPresentation : ICachedPresentation
        {
        /// <summary>
        /// The element is stored without a null check. Every definition call receives it, and a
        /// null element would only surface as a caught exception, which leaves the member in state
        /// 2.
        /// </summary>
        public CachedPresentation(Microsoft.Office.Interop.PowerPoint.Presentation element)
        {
            Element = element;
        }

        public Microsoft.Office.Interop.PowerPoint.Presentation Element { get; }

        /// <summary>
        /// The definition is called only while _state_Source is 0. A non-null result moves the
        /// state to 1 and a null result moves it to 2. After that the stored pair is returned, so a
        /// second call never touches COM again. It returns true only in state 1, and in state 2 the
        /// out value is null.
        /// </summary>
        public bool TryGetSource(out Microsoft.Office.Interop.PowerPoint.Presentation value)
        {
            if (_state_Source == 0)
            {
                try
                {
                    _value_Source = PresentationDefinition.Source(Element);
                    // A null result is stored as state 2 rather than left at 0, so a member that
                    // is genuinely absent is not queried again on later calls.
                    _state_Source = _value_Source == null ? (byte)2 : (byte)1;
                }
                catch (Exception)
                {
                    // A thrown exception ends in the same state 2 as a null result, so callers
                    // cannot tell a failed read from a missing value, and the read is never
                    // retried.
                    _state_Source = 2;
                }
            }

            value = _value_Source;
            return _state_Source == 1;
        }

        /// <summary>
        /// The _cacheBuilt_Source flag is set before the lookup, so the wrapper is built at most
        /// once. Repeated reads return the same CachedPresentationSource instance, or null every
        /// time if the first lookup failed.
        /// </summary>
        public ICachedPresentationSource? Source
        {
            get
            {
                if (!_cacheBuilt_Source)
                {
                    _cacheBuilt_Source = true;
                    // State 1 already implies a non-null value. The wrapper is created only on
                    // that path, so _cache_Source stays null after a failed or absent lookup.
                    if (TryGetSource(out Microsoft.Office.Interop.PowerPoint.Presentation? value_) && value_ != null)
                    {
                        _cache_Source = new CachedPresentationSource(value_);
                    }
                }

                return _cache_Source;
            }
        }

        /// <summary>
        /// Both this method and TryGetSource return a Presentation from PresentationDefinition. The
        /// difference lies in the wrapper each result feeds: CachedPresentationRuntime exposes
        /// session data, while CachedPresentationSource exposes file name and path.
        /// </summary>
        public bool TryGetRuntime(out Microsoft.Office.Interop.PowerPoint.Presentation value)
        {
            if (_state_Runtime == 0)
            {
                try
                {
                    _value_Runtime = PresentationDefinition.Runtime(Element);
                    _state_Runtime = _value_Runtime == null ? (byte)2 : (byte)1;
                }
                catch (Exception)
                {
                    _state_Runtime = 2;
                }
            }

            value = _value_Runtime;
            return _state_Runtime == 1;
        }

        /// <summary>
        /// Follows the same build-once pattern as Source. The runtime wrapper is created from
        /// whatever PresentationDefinition.Runtime returned, on first access only.
        /// </summary>
        public ICachedPresentationRuntime? Runtime
        {
            get
            {
                if (!_cacheBuilt_Runtime)
                {
                    _cacheBuilt_Runtime = true;
                    if (TryGetRuntime(out Microsoft.Office.Interop.PowerPoint.Presentation? value_) && value_ != null)
                    {
                        _cache_Runtime = new CachedPresentationRuntime(value_);
                    }
                }

                return _cache_Runtime;
            }
        }

        /// <summary>
        /// Same three-state memo as TryGetSource, applied to the notes master.
        /// </summary>
        public bool TryGetNotesMaster(out Microsoft.Office.Interop.PowerPoint.Master value)
        {
            if (_state_NotesMaster == 0)
            {
                try
                {
                    _value_NotesMaster = PresentationDefinition.NotesMaster(Element);
                    _state_NotesMaster = _value_NotesMaster == null ? (byte)2 : (byte)1;
                }
                catch (Exception)
                {
                    _state_NotesMaster = 2;
                }
            }

            value = _value_NotesMaster;
            return _state_NotesMaster == 1;
        }

        /// <summary>
        /// Wraps the notes master in a CachedMaster on first access. A failed lookup gives null
        /// from then on.
        /// </summary>
        public ICachedMaster? NotesMaster
        {
            get
            {
                if (!_cacheBuilt_NotesMaster)
                {
                    _cacheBuilt_NotesMaster = true;
                    if (TryGetNotesMaster(out Microsoft.Office.Interop.PowerPoint.Master? value_) && value_ != null)
                    {
                        _cache_NotesMaster = new CachedMaster(value_);
                    }
                }

                return _cache_NotesMaster;
            }
        }

        /// <summary>
        /// Same three-state memo, applied to page setup.
        /// </summary>
        public bool TryGetPageSetup(out Microsoft.Office.Interop.PowerPoint.PageSetup value)
        {
            if (_state_PageSetup == 0)
            {
                try
                {
                    _value_PageSetup = PresentationDefinition.PageSetup(Element);
                    _state_PageSetup = _value_PageSetup == null ? (byte)2 : (byte)1;
                }
                catch (Exception)
                {
                    _state_PageSetup = 2;
                }
            }

            value = _value_PageSetup;
            return _state_PageSetup == 1;
        }

        /// <summary>
        /// Builds one CachedPageSetup on first access and returns that same instance afterwards.
        /// </summary>
        public ICachedPageSetup? PageSetup
        {
            get
            {
                if (!_cacheBuilt_PageSetup)
                {
                    _cacheBuilt_PageSetup = true;
                    if (TryGetPageSetup(out Microsoft.Office.Interop.PowerPoint.PageSetup? value_) && value_ != null)
                    {
                        _cache_PageSetup = new CachedPageSetup(value_);
                    }
                }

                return _cache_PageSetup;
            }
        }

        /// <summary>
        /// Same three-state memo, applied to slide show settings.
        /// </summary>
        public bool TryGetSlideShowSettings(out Microsoft.Office.Interop.PowerPoint.SlideShowSettings value)
        {
            if (_state_SlideShowSettings == 0)
            {
                try
                {
                    _value_SlideShowSettings = PresentationDefinition.SlideShowSettings(Element);
                    _state_SlideShowSettings = _value_SlideShowSettings == null ? (byte)2 : (byte)1;
                }
                catch (Exception)
                {
                    _state_SlideShowSettings = 2;
                }
            }

            value = _value_SlideShowSettings;
            return _state_SlideShowSettings == 1;
        }

        /// <summary>
        /// Builds one CachedSlideShowSettings on first access. A null or failing lookup leaves this
        /// property null permanently.
        /// </summary>
        public ICachedSlideShowSettings? SlideShowSettings
        {
            get
            {
                if (!_cacheBuilt_SlideShowSettings)
                {
                    _cacheBuilt_SlideShowSettings = true;
                    if (TryGetSlideShowSettings(out Microsoft.Office.Interop.PowerPoint.SlideShowSettings? value_) && value_ != null)
                    {
                        _cache_SlideShowSettings = new CachedSlideShowSettings(value_);
                    }
                }

                return _cache_SlideShowSettings;
            }
        }

        /// <summary>
        /// Materializes the tag entries into a list on first access. The flag is raised before the
        /// try, so an exception leaves _cache_Tags null for good instead of retrying. Null means
        /// the collection could not be read, while an empty list means it was read and had no
        /// usable entries.
        /// </summary>
        public IReadOnlyList<ICachedTag>? Tags
        {
            get
            {
                if (!_materialized_Tags)
                {
                    _materialized_Tags = true;
                    try
                    {
                        // The definition may return a lazy sequence. The foreach below sits inside
                        // the same try, so a failure part-way through enumeration is caught too,
                        // and the partial list is dropped because the assignment to the field is
                        // never reached.
                        IEnumerable<TagEntry>? entries = PresentationDefinition.Tags(Element);
                        if (entries != null)
                        {
                            var list = new List<CachedTag>();
                            foreach (TagEntry entry in entries)
                            {
                                // Null entries are skipped. With input [a, null, b] the cached
                                // list holds two wrappers.
                                if (entry != null)
                                {
                                    list.Add(new CachedTag(entry));
                                }
                            }

                            // The field is assigned only once the whole sequence has been read. A
                            // reader therefore sees either null or a complete list, never a partly
                            // filled one.
                            _cache_Tags = list;
                        }
                    }
                    catch (Exception)
                    {
                        // An unreadable collection stays unset.
                    }
                }

                return _cache_Tags;
            }
        }

        /// <summary>
        /// Same one-time materialization as Tags, with each non-null ExtraColorEntry wrapped in a
        /// CachedExtraColor.
        /// </summary>
        public IReadOnlyList<ICachedExtraColor>? ExtraColors
        {
            get
            {
                if (!_materialized_ExtraColors)
                {
                    _materialized_ExtraColors = true;
                    try
                    {
                        IEnumerable<ExtraColorEntry>? entries = PresentationDefinition.ExtraColors(Element);
                        if (entries != null)
                        {
                            var list = new List<CachedExtraColor>();
                            foreach (ExtraColorEntry entry in entries)
                            {
                                if (entry != null)
                                {
                                    list.Add(new CachedExtraColor(entry));
                                }
                            }

                            _cache_ExtraColors = list;
                        }
                    }
                    catch (Exception)
                    {
                        // An unreadable collection stays unset.
                    }
                }

                return _cache_ExtraColors;
            }
        }

        /// <summary>
        /// Materializes the slides once, as Tags does, but also passes each slide its position in
        /// the source sequence.
        /// </summary>
        public IReadOnlyList<ICachedSlide>? Slides
        {
            get
            {
                if (!_materialized_Slides)
                {
                    _materialized_Slides = true;
                    try
                    {
                        IEnumerable<Microsoft.Office.Interop.PowerPoint.Slide>? slides = PresentationDefinition.Slides(Element);
                        if (slides != null)
                        {
                            // The index counts every element that is enumerated, including null
                            // ones. The position handed to CachedSlide therefore matches the
                            // source order rather than the position in the filtered list.
                            int index = 0;
                            var list = new List<CachedSlide>();
                            foreach (Microsoft.Office.Interop.PowerPoint.Slide slide in slides)
                            {
                                if (slide != null)
                                {
                                    list.Add(new CachedSlide(slide, index));
                                }

                                // The increment sits outside the null check. For [s0, null, s2]
                                // this gives CachedSlide(s0, 0) and CachedSlide(s2, 2) in a list
                                // of count 2, so a list position and the slide's index can differ.
                                index++;
                            }

                            _cache_Slides = list;
                        }
                    }
                    catch (Exception)
                    {
                        // An unreadable collection stays unset.
                    }
                }

                return _cache_Slides;
            }
        }

        /// <summary>
        /// Same one-time materialization, wrapping each non-null Design in a CachedDesign.
        /// </summary>
        public IReadOnlyList<ICachedDesign>? Designs
        {
            get
            {
                if (!_materialized_Designs)
                {
                    _materialized_Designs = true;
                    try
                    {
                        IEnumerable<Microsoft.Office.Interop.PowerPoint.Design>? designs = PresentationDefinition.Designs(Element);
                        if (designs != null)
                        {
                            var list = new List<CachedDesign>();
                            foreach (Microsoft.Office.Interop.PowerPoint.Design design in designs)
                            {
                                if (design != null)
                                {
                                    list.Add(new CachedDesign(design));
                                }
                            }

                            _cache_Designs = list;
                        }
                    }
                    catch (Exception)
                    {
                        // An unreadable collection stays unset.
                    }
                }

                return _cache_Designs;
            }
        }

        /// <summary>
        /// Same one-time materialization over SectionProxy items, which come from the definition
        /// rather than straight from interop.
        /// </summary>
        public IReadOnlyList<ICachedSection>? Sections
        {
            get
            {
                if (!_materialized_Sections)
                {
                    _materialized_Sections = true;
                    try
                    {
                        IEnumerable<SectionProxy>? sections = PresentationDefinition.Sections(Element);
                        if (sections != null)
                        {
                            var list = new List<CachedSection>();
                            foreach (SectionProxy section in sections)
                            {
                                if (section != null)
                                {
                                    list.Add(new CachedSection(section));
                                }
                            }

                            _cache_Sections = list;
                        }
                    }
                    catch (Exception)
                    {
                        // An unreadable collection stays unset.
                    }
                }

                return _cache_Sections;
            }
        }

        /// <summary>
        /// Same one-time materialization for built-in document properties. It shares the
        /// CachedDocumentProperty wrapper type with CustomDocumentProperties but keeps a separate
        /// cache field.
        /// </summary>
        public IReadOnlyList<ICachedDocumentProperty>? BuiltInDocumentProperties
        {
            get
            {
                if (!_materialized_BuiltInDocumentProperties)
                {
                    _materialized_BuiltInDocumentProperties = true;
                    try
                    {
                        IEnumerable<DocumentPropertyEntry>? entries = PresentationDefinition.BuiltInDocumentProperties(Element);
                        if (entries != null)
                        {
                            var list = new List<CachedDocumentProperty>();
                            foreach (DocumentPropertyEntry entry in entries)
                            {
                                if (entry != null)
                                {
                                    list.Add(new CachedDocumentProperty(entry));
                                }
                            }

                            _cache_BuiltInDocumentProperties = list;
                        }
                    }
                    catch (Exception)
                    {
                        // An unreadable collection stays unset.
                    }
                }

                return _cache_BuiltInDocumentProperties;
            }
        }

        /// <summary>
        /// Same one-time materialization, wrapping each non-null interop Font in a
        /// CachedPresentationFont.
        /// </summary>
        public IReadOnlyList<ICachedPresentationFont>? Fonts
        {
            get
            {
                if (!_materialized_Fonts)
                {
                    _materialized_Fonts = true;
                    try
                    {
                        IEnumerable<Microsoft.Office.Interop.PowerPoint.Font>? fonts = PresentationDefinition.Fonts(Element);
                        if (fonts != null)
                        {
                            var list = new List<CachedPresentationFont>();
                            foreach (Microsoft.Office.Interop.PowerPoint.Font font in fonts)
                            {
                                if (font != null)
                                {
                                    list.Add(new CachedPresentationFont(font));
                                }
                            }

                            _cache_Fonts = list;
                        }
                    }
                    catch (Exception)
                    {
                        // An unreadable collection stays unset.
                    }
                }

                return _cache_Fonts;
            }
        }

        /// <summary>
        /// Same one-time materialization as BuiltInDocumentProperties, reading the custom set
        /// through its own definition call and keeping its own flag.
        /// </summary>
        public IReadOnlyList<ICachedDocumentProperty>? CustomDocumentProperties
        {
            get
            {
                if (!_materialized_CustomDocumentProperties)
                {
                    _materialized_CustomDocumentProperties = true;
                    try
                    {
                        IEnumerable<DocumentPropertyEntry>? entries = PresentationDefinition.CustomDocumentProperties(Element);
                        if (entries != null)
                        {
                            var list = new List<CachedDocumentProperty>();
                            foreach (DocumentPropertyEntry entry in entries)
                            {
                                if (entry != null)
                                {
                                    list.Add(new CachedDocumentProperty(entry));
                                }
                            }

                            _cache_CustomDocumentProperties = list;
                        }
                    }
                    catch (Exception)
                    {
                        // An unreadable collection stays unset.
                    }
                }

                return _cache_CustomDocumentProperties;
            }
        }

        /// <summary>
        /// Each scalar member uses a state byte (0 unread, 1 present, 2 absent or failed) and a
        /// stored value. The value is meaningful only in state 1.
        /// </summary>
        private byte _state_Source;
        private Microsoft.Office.Interop.PowerPoint.Presentation? _value_Source;
        /// <summary>
        /// The _cacheBuilt flags are kept separate from the state bytes. They record that the
        /// wrapper step ran, so a failed lookup is not repeated through the property either.
        /// </summary>
        private bool _cacheBuilt_Source;
        private CachedPresentationSource? _cache_Source;
        private byte _state_Runtime;
        private Microsoft.Office.Interop.PowerPoint.Presentation? _value_Runtime;
        private bool _cacheBuilt_Runtime;
        private CachedPresentationRuntime? _cache_Runtime;
        private byte _state_NotesMaster;
        private Microsoft.Office.Interop.PowerPoint.Master? _value_NotesMaster;
        private bool _cacheBuilt_NotesMaster;
        private CachedMaster? _cache_NotesMaster;
        private byte _state_PageSetup;
        private Microsoft.Office.Interop.PowerPoint.PageSetup? _value_PageSetup;
        private bool _cacheBuilt_PageSetup;
        private CachedPageSetup? _cache_PageSetup;
        private byte _state_SlideShowSettings;
        private Microsoft.Office.Interop.PowerPoint.SlideShowSettings? _value_SlideShowSettings;
        private bool _cacheBuilt_SlideShowSettings;
        private CachedSlideShowSettings? _cache_SlideShowSettings;
        /// <summary>
        /// The _materialized flags pair with nullable list fields. A raised flag with a null list
        /// means the collection read failed or returned null.
        /// </summary>
        private bool _materialized_Tags;
        private IReadOnlyList<CachedTag>? _cache_Tags;
        private bool _materialized_ExtraColors;
        private IReadOnlyList<CachedExtraColor>? _cache_ExtraColors;
        private bool _materialized_Slides;
        private IReadOnlyList<CachedSlide>? _cache_Slides;
        private bool _materialized_Designs;
        private IReadOnlyList<CachedDesign>? _cache_Designs;
        private bool _materialized_Sections;
        private IReadOnlyList<CachedSection>? _cache_Sections;
        private bool _materialized_BuiltInDocumentProperties;
        private IReadOnlyList<CachedDocumentProperty>? _cache_BuiltInDocumentProperties;
        private bool _materialized_Fonts;
        private IReadOnlyList<CachedPresentationFont>? _cache_Fonts;
        private bool _materialized_CustomDocumentProperties;
        private IReadOnlyList<CachedDocumentProperty>? _cache_CustomDocumentProperties;
    }

    /// <summary>
    /// Wraps one interop Font and reads its name and embedded flag lazily through
    /// PresentationFontDefinition, each at most once.
    /// </summary>
    public sealed class CachedPresentationFont : ICachedPresentationFont
        {
        public CachedPresentationFont(Microsoft.Office.Interop.PowerPoint.Font element)
        {
            Element = element;
        }

        public Microsoft.Office.Interop.PowerPoint.Font Element { get; }

        /// <summary>
        /// Uses the same three-state memo as the presentation members. The definition is called
        /// only while _state_Name is 0.
        /// </summary>
        public bool TryGetName(out string? value)
        {
            if (_state_Name == 0)
            {
                try
                {
                    _value_Name = PresentationFontDefinition.Name(Element);
                    _state_Name = _value_Name == null ? (byte)2 : (byte)1;
                }
                catch (Exception)
                {
                    _state_Name = 2;
                }
            }

            value = _value_Name;
            return _state_Name == 1;
        }

        /// <summary>
        /// The result of TryGetName is ignored, so this property returns null both when the name is
        /// missing and when reading it threw. Those two cases also share state 2 in the underlying
        /// memo.
        /// </summary>
        public string? Name
        {
            get
            {
                TryGetName(out string? value);
                return value;
            }
        }

        /// <summary>
        /// For a nullable bool, presence is judged by HasValue rather than by a null reference
        /// check.
        /// </summary>
        public bool TryGetEmbedded(out bool? value)
        {
            if (_state_Embedded == 0)
            {
                try
                {
                    _value_Embedded = PresentationFontDefinition.Embedded(Element);
                    // A stored false counts as present. A result of false gives state 1, so
                    // TryGetEmbedded returns true with value false, and only a null result gives
                    // state 2.
                    _state_Embedded = _value_Embedded.HasValue ? (byte)1 : (byte)2;
                }
                catch (Exception)
                {
                    _state_Embedded = 2;
                }
            }

            value = _value_Embedded;
            return _state_Embedded == 1;
        }

        /// <summary>
        /// Returns null when the flag is unknown or unreadable, and true or false otherwise.
        /// </summary>
        public bool? Embedded
        {
            get
            {
                TryGetEmbedded(out bool? value);
                return value;
            }
        }

        private byte _state_Name;
        private string? _value_Name;
        private byte _state_Embedded;
        private bool? _value_Embedded;
    }

    /// <summary>
    /// Wraps the Presentation returned by PresentationDefinition.Runtime and exposes session-level
    /// values, each read lazily with the same state-byte memo.
    /// </summary>
    public sealed class CachedPresentationRuntime : ICachedPresentationRuntime
        {
        public CachedPresentationRuntime(Microsoft.Office.Interop.PowerPoint.Presentation element)
        {
            Element = element;
        }

        public Microsoft.Office.Interop.PowerPoint.Presentation Element { get; }

        /// <summary>
        /// The definition is called once. A null or thrown result is cached as state 2, and the out
        /// value is null in that case.
        /// </summary>
        public bool TryGetOpenPresentationId(out string? value)
        {
            if (_state_OpenPresentationId == 0)
            {
                try
                {
                    _value_OpenPresentationId = PresentationRuntimeDefinition.OpenPresentationId(Element);
                    _state_OpenPresentationId = _value_OpenPresentationId == null ? (byte)2 : (byte)1;
                }
                catch (Exception)
                {
                    _state_OpenPresentationId = 2;
                }
            }

            value = _value_OpenPresentationId;
            return _state_OpenPresentationId == 1;
        }

        public string? OpenPresentationId
        {
            get
            {
                TryGetOpenPresentationId(out string? value);
                return value;
            }
        }

        /// <summary>
        /// Same memo as TryGetOpenPresentationId, reading the name through
        /// PresentationRuntimeDefinition.
        /// </summary>
        public bool TryGetName(out string? value)
        {
            if (_state_Name == 0)
            {
                try
                {
                    _value_Name = PresentationRuntimeDefinition.Name(Element);
                    _state_Name = _value_Name == null ? (byte)2 : (byte)1;
                }
                catch (Exception)
                {
                    _state_Name = 2;
                }
            }

            value = _value_Name;
            return _state_Name == 1;
        }

        public string? Name
        {
            get
            {
                TryGetName(out string? value);
                return value;
            }
        }

        /// <summary>
        /// Presence is judged by HasValue, so a stored false means the presentation reported not
        /// saved, not that the value is missing.
        /// </summary>
        public bool TryGetSaved(out bool? value)
        {
            if (_state_Saved == 0)
            {
                try
                {
                    _value_Saved = PresentationRuntimeDefinition.Saved(Element);
                    _state_Saved = _value_Saved.HasValue ? (byte)1 : (byte)2;
                }
                catch (Exception)
                {
                    _state_Saved = 2;
                }
            }

            value = _value_Saved;
            return _state_Saved == 1;
        }

        public bool? Saved
        {
            get
            {
                TryGetSaved(out bool? value);
                return value;
            }
        }

        /// <summary>
        /// Same nullable-bool memo as TryGetSaved. Only a null result or an exception gives state
        /// 2.
        /// </summary>
        public bool TryGetReadOnly(out bool? value)
        {
            if (_state_ReadOnly == 0)
            {
                try
                {
                    _value_ReadOnly = PresentationRuntimeDefinition.ReadOnly(Element);
                    _state_ReadOnly = _value_ReadOnly.HasValue ? (byte)1 : (byte)2;
                }
                catch (Exception)
                {
                    _state_ReadOnly = 2;
                }
            }

            value = _value_ReadOnly;
            return _state_ReadOnly == 1;
        }

        public bool? ReadOnly
        {
            get
            {
                TryGetReadOnly(out bool? value);
                return value;
            }
        }

        /// <summary>
        /// Caches the interop Application reference returned by the definition. A null result or an
        /// exception gives state 2.
        /// </summary>
        public bool TryGetApplication(out Microsoft.Office.Interop.PowerPoint.Application value)
        {
            if (_state_Application == 0)
            {
                try
                {
                    _value_Application = PresentationRuntimeDefinition.Application(Element);
                    _state_Application = _value_Application == null ? (byte)2 : (byte)1;
                }
                catch (Exception)
                {
                    _state_Application = 2;
                }
            }

            value = _value_Application;
            return _state_Application == 1;
        }

        /// <summary>
        /// Builds one CachedApplication on first access and hands back that same instance
        /// afterwards. A failed lookup gives null from then on.
        /// </summary>
        public ICachedApplication? Application
        {
            get
            {
                if (!_cacheBuilt_Application)
                {
                    _cacheBuilt_Application = true;
                    if (TryGetApplication(out Microsoft.Office.Interop.PowerPoint.Application? value_) && value_ != null)
                    {
                        _cache_Application = new CachedApplication(value_);
                    }
                }

                return _cache_Application;
            }
        }

        /// <summary>
        /// Same three-state memo for the slide show window. A null result is stored as state 2 and
        /// is not queried again.
        /// </summary>
        public bool TryGetSlideShowWindow(out Microsoft.Office.Interop.PowerPoint.SlideShowWindow value)
        {
            if (_state_SlideShowWindow == 0)
            {
                try
                {
                    _value_SlideShowWindow = PresentationRuntimeDefinition.SlideShowWindow(Element);
                    _state_SlideShowWindow = _value_SlideShowWindow == null ? (byte)2 : (byte)1;
                }
                catch (Exception)
                {
                    _state_SlideShowWindow = 2;
                }
            }

            value = _value_SlideShowWindow;
            return _state_SlideShowWindow == 1;
        }

        /// <summary>
        /// Wraps the slide show window once. The _cacheBuilt flag keeps a null result from
        /// triggering a second lookup.
        /// </summary>
        public ICachedSlideShowWindow? SlideShowWindow
        {
            get
            {
                if (!_cacheBuilt_SlideShowWindow)
                {
                    _cacheBuilt_SlideShowWindow = true;
                    if (TryGetSlideShowWindow(out Microsoft.Office.Interop.PowerPoint.SlideShowWindow? value_) && value_ != null)
                    {
                        _cache_SlideShowWindow = new CachedSlideShowWindow(value_);
                    }
                }

                return _cache_SlideShowWindow;
            }
        }

        /// <summary>
        /// Materializes the document windows once, skipping null ones. An exception during the read
        /// or the enumeration leaves the property null permanently.
        /// </summary>
        public IReadOnlyList<ICachedWindow>? Windows
        {
            get
            {
                if (!_materialized_Windows)
                {
                    _materialized_Windows = true;
                    try
                    {
                        IEnumerable<Microsoft.Office.Interop.PowerPoint.DocumentWindow>? windows = PresentationRuntimeDefinition.Windows(Element);
                        if (windows != null)
                        {
                            var list = new List<CachedWindow>();
                            foreach (Microsoft.Office.Interop.PowerPoint.DocumentWindow window in windows)
                            {
                                if (window != null)
                                {
                                    list.Add(new CachedWindow(window));
                                }
                            }

                            _cache_Windows = list;
                        }
                    }
                    catch (Exception)
                    {
                        // An unreadable collection stays unset.
                    }
                }

                return _cache_Windows;
            }
        }

        /// <summary>
        /// State bytes use the same 0, 1 and 2 meaning as in CachedPresentation. The Application
        /// and SlideShowWindow members add build-once flags for their wrappers.
        /// </summary>
        private byte _state_OpenPresentationId;
        private string? _value_OpenPresentationId;
        private byte _state_Name;
        private string? _value_Name;
        private byte _state_Saved;
        private bool? _value_Saved;
        private byte _state_ReadOnly;
        private bool? _value_ReadOnly;
        private byte _state_Application;
        private Microsoft.Office.Interop.PowerPoint.Application? _value_Application;
        private bool _cacheBuilt_Application;
        private CachedApplication? _cache_Application;
        private byte _state_SlideShowWindow;
        private Microsoft.Office.Interop.PowerPoint.SlideShowWindow? _value_SlideShowWindow;
        private bool _cacheBuilt_SlideShowWindow;
        private CachedSlideShowWindow? _cache_SlideShowWindow;
        private bool _materialized_Windows;
        private IReadOnlyList<CachedWindow>? _cache_Windows;
    }

    /// <summary>
    /// Wraps the Presentation returned by PresentationDefinition.Source and exposes its file name
    /// and path, each read at most once.
    /// </summary>
    public sealed class CachedPresentationSource : ICachedPresentationSource
        {
        public CachedPresentationSource(Microsoft.Office.Interop.PowerPoint.Presentation element)
        {
            Element = element;
        }

        public Microsoft.Office.Interop.PowerPoint.Presentation Element { get; }

        /// <summary>
        /// Same three-state memo. A null or thrown result becomes state 2, and the out value is
        /// null in that case.
        /// </summary>
        public bool TryGetFullName(out string? value)
        {
            if (_state_FullName == 0)
            {
                try
                {
                    _value_FullName = PresentationSourceDefinition.FullName(Element);
                    _state_FullName = _value_FullName == null ? (byte)2 : (byte)1;
                }
                catch (Exception)
                {
                    _state_FullName = 2;
                }
            }

            value = _value_FullName;
            return _state_FullName == 1;
        }

        /// <summary>
        /// Returns the cached full name, or null when it was absent or failed to read. The two
        /// cases cannot be told apart here.
        /// </summary>
        public string? FullName
        {
            get
            {
                TryGetFullName(out string? value);
                return value;
            }
        }

        /// <summary>
        /// Same memo as TryGetFullName, read through PresentationSourceDefinition.Path.
        /// </summary>
        public bool TryGetPath(out string? value)
        {
            if (_state_Path == 0)
            {
                try
                {
                    _value_Path = PresentationSourceDefinition.Path(Element);
                    _state_Path = _value_Path == null ? (byte)2 : (byte)1;
                }
                catch (Exception)
                {
                    _state_Path = 2;
                }
            }

            value = _value_Path;
            return _state_Path == 1;
        }

        public string? Path
        {
            get
            {
                TryGetPath(out string? value);
                return value;
            }
        }

        /// <summary>
        /// Each string member keeps a state byte and a value. The value is meaningful only when its
        /// state is 1.
        /// </summary>
        private byte _state_FullName;
        private string? _value_FullName;
        private byte _state_Path;
        private string? _value_Path;
    }

    /// <summary>
    /// Wraps a PlaceholderFormat and reads its type, name and contained shape type lazily through
    /// PlaceholderFormatDefinition.
    /// </summary>
    public sealed class CachedPlaceholderFormat : ICachedPlaceholderFormat
        {
        public CachedPlaceholderFormat(Microsoft.Office.Interop.PowerPoint.PlaceholderFormat element)
        {
            Element = element;
        }

        public Microsoft.Office.Interop.PowerPoint.PlaceholderFormat Element { get; }

        /// <summary>
        /// Enum results are nullable, and presence is judged by HasValue. Any enum member,
        /// including its default value, counts as present when the definition returns it.
        /// </summary>
        public bool TryGetType(out PlaceholderType? value)
        {
            if (_state_Type == 0)
            {
                try
                {
                    _value_Type = PlaceholderFormatDefinition.Type(Element);
                    _state_Type = _value_Type.HasValue ? (byte)1 : (byte)2;
                }
                catch (Exception)
                {
                    _state_Type = 2;
                }
            }

            value = _value_Type;
            return _state_Type == 1;
        }

        public PlaceholderType? Type
        {
            get
            {
                TryGetType(out PlaceholderType? value);
                return value;
            }
        }

        /// <summary>
        /// Same string memo as elsewhere. A null name is cached as state 2 and not requested again.
        /// </summary>
        public bool TryGetName(out string? value)
        {
            if (_state_Name == 0)
            {
                try
                {
                    _value_Name = PlaceholderFormatDefinition.Name(Element);
                    _state_Name = _value_Name == null ? (byte)2 : (byte)1;
                }
                catch (Exception)
                {
                    _state_Name = 2;
                }
            }

            value = _value_Name;
            return _state_Name == 1;
        }

        public string? Name
        {
            get
            {
                TryGetName(out string? value);
                return value;
            }
        }

        /// <summary>
        /// Follows the same nullable-enum pattern as TryGetType. A null result or an exception
        /// gives state 2, and ContainedType then returns null.
        /// </summary>
        public bool TryGetContainedType(out ShapeType? value)
        {
            if (_state_ContainedType == 0)
            {
                try
                {
                    _value_ContainedType = PlaceholderFormatDefinition.ContainedType(Element);
                    _state_ContainedType = _value_ContainedType.HasValue ? (byte)1 : (byte)2;
                }
                catch (Exception)
                {
                    _state_ContainedType = 2;
                }
            }

            value = _value_ContainedType;
            return _state_ContainedType == 1;
        }

        public ShapeType? ContainedType
        {
            get
            {
                TryGetContainedType(out ShapeType? value);
                return value;
            }
        }

        /// <summary>
        /// The state bytes start at 0, so each definition call runs on first access only. Once a
        /// state is set, it stays at 1 or 2 for the life of the instance.
        /// </summary>
        private byte _state_Type;
        private PlaceholderType? _value_Type;
        private byte _state_Name;
        private string? _value_Name;
        private byte _state_ContainedType;
        private ShapeType? _value_ContainedType;
    }
}
