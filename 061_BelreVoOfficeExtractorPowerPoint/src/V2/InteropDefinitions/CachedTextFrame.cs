/*
 * Wraps a TextFrame2 and lazily reads its text, text presence, length, language, frame format,
 * default paragraph format, default run format and paragraphs. Each scalar is fetched once through
 * the definition helper and cached together with a success state. Each format object is wrapped at
 * most once in its own cached type, built on first property access. The paragraph list is built
 * once, with each CachedParagraph receiving this frame as its parent and its position in the
 * source collection. Exceptions are swallowed throughout, so failures appear as false Try results
 * or null properties, and nothing is retried.
 */
using System;
using System.Collections.Generic;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedTextFrame : ICachedTextFrame
    {
        private readonly TextFrame2 _element;
        private readonly ICachedShape _ctx_parentShape;
        /// <summary>
        /// 0 means unread, 1 means read with a non-null result, and 2 means the result was null or
        /// the call threw. Every _state_ field in this class follows that rule.
        /// </summary>
        private byte _state_Text;
        private string _value_Text;
        private byte _state_HasText;
        private bool? _value_HasText;
        private byte _state_Length;
        private int? _value_Length;
        private byte _state_LanguageID;
        private string _value_LanguageID;
        private byte _state_TextFrameFormat;
        private TextFrame2 _value_TextFrameFormat;
        /// <summary>
        /// The _cacheBuilt_ flags mark whether a wrapper object has been attempted; they are set
        /// before the read, so a failure never causes a second attempt.
        /// </summary>
        private bool _cacheBuilt_TextFrameFormat;
        private CachedTextFrameFormat _cache_TextFrameFormat;
        private byte _state_DefaultParagraphFormat;
        private Microsoft.Office.Core.ParagraphFormat2 _value_DefaultParagraphFormat;
        private bool _cacheBuilt_DefaultParagraphFormat;
        private CachedParagraphFormat _cache_DefaultParagraphFormat;
        private byte _state_DefaultRunFormat;
        private Microsoft.Office.Core.TextRange2 _value_DefaultRunFormat;
        private bool _cacheBuilt_DefaultRunFormat;
        private CachedRunFormat _cache_DefaultRunFormat;
        /// <summary>
        /// Set on first access even if reading the paragraphs throws, which leaves the list null
        /// permanently.
        /// </summary>
        private bool _materialized_Paragraphs;
        private IReadOnlyList<CachedParagraph> _cache_Paragraphs;
        /// <summary>
        /// The parent shape defaults to null; the paragraphs built later receive this frame, not
        /// the shape.
        /// </summary>
        public CachedTextFrame(TextFrame2 element, ICachedShape parentShape = null)
        {
            _element = element;
            _ctx_parentShape = parentShape;
        }
        public TextFrame2 Element
        {
            get { return _element; }
        }
        /// <summary>
        /// Immediate parent shape.
        /// </summary>
        public ICachedShape ParentShape
        {
            get
            {
                return _ctx_parentShape;
            }
        }
        public bool TryGetText(out string value)
        {
            if (_state_Text == 0)
            {
                try
                {
                    _value_Text = TextFrameDefinition.Text(_element);
                    // Only null marks the text as missing, so an empty string is recorded as
                    // success.
                    _state_Text = _value_Text == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Text = 2;
                }
                catch (Exception)
                {
                    _state_Text = 2;
                }
            }
            value = _value_Text;
            return _state_Text == 1;
        }
        public string Text
        {
            get
            {
                string __v;
                TryGetText(out __v);
                return __v;
            }
        }
        public bool TryGetHasText(out bool? value)
        {
            if (_state_HasText == 0)
            {
                try
                {
                    _value_HasText = TextFrameDefinition.HasText(_element);
                    // HasText is cached on its own and is never derived from Text or Length.
                    _state_HasText = _value_HasText.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_HasText = 2;
                }
                catch (Exception)
                {
                    _state_HasText = 2;
                }
            }
            value = _value_HasText;
            return _state_HasText == 1;
        }
        public bool? HasText
        {
            get
            {
                bool? __v;
                TryGetHasText(out __v);
                return __v;
            }
        }
        public bool TryGetLength(out int? value)
        {
            if (_state_Length == 0)
            {
                try
                {
                    // The length is read separately from Text, so a failure in one does not affect
                    // the other.
                    _value_Length = TextFrameDefinition.Length(_element);
                    _state_Length = _value_Length.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Length = 2;
                }
                catch (Exception)
                {
                    _state_Length = 2;
                }
            }
            value = _value_Length;
            return _state_Length == 1;
        }
        public int? Length
        {
            get
            {
                int? __v;
                TryGetLength(out __v);
                return __v;
            }
        }
        public bool TryGetLanguageID(out string value)
        {
            if (_state_LanguageID == 0)
            {
                try
                {
                    // The language comes back as a string and is cached under the same
                    // null-means-failure rule.
                    _value_LanguageID = TextFrameDefinition.LanguageID(_element);
                    _state_LanguageID = _value_LanguageID == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_LanguageID = 2;
                }
                catch (Exception)
                {
                    _state_LanguageID = 2;
                }
            }
            value = _value_LanguageID;
            return _state_LanguageID == 1;
        }
        public string LanguageID
        {
            get
            {
                string __v;
                TryGetLanguageID(out __v);
                return __v;
            }
        }
        public bool TryGetTextFrameFormat(out TextFrame2 value)
        {
            if (_state_TextFrameFormat == 0)
            {
                try
                {
                    // The helper returns a TextFrame2, which TextFrameFormat then wraps in a
                    // CachedTextFrameFormat.
                    _value_TextFrameFormat = TextFrameDefinition.TextFrameFormat(_element);
                    _state_TextFrameFormat = _value_TextFrameFormat == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_TextFrameFormat = 2;
                }
                catch (Exception)
                {
                    _state_TextFrameFormat = 2;
                }
            }
            value = _value_TextFrameFormat;
            return _state_TextFrameFormat == 1;
        }
        public ICachedTextFrameFormat TextFrameFormat
        {
            get
            {
                if (!_cacheBuilt_TextFrameFormat)
                {
                    // Marked before the read, so a null or failed result leaves TextFrameFormat
                    // null on every later call.
                    _cacheBuilt_TextFrameFormat = true;
                    TextFrame2 __v;
                    // The wrapper is created only for a non-null object and receives no parent
                    // context.
                    if (TryGetTextFrameFormat(out __v) && __v != null)
                        _cache_TextFrameFormat = new CachedTextFrameFormat(__v);
                }
                return _cache_TextFrameFormat;
            }
        }
        public bool TryGetDefaultParagraphFormat(out Microsoft.Office.Core.ParagraphFormat2 value)
        {
            if (_state_DefaultParagraphFormat == 0)
            {
                try
                {
                    // A throw leaves this field null and moves the state to 2, just as a null
                    // result does.
                    _value_DefaultParagraphFormat = TextFrameDefinition.DefaultParagraphFormat(_element);
                    _state_DefaultParagraphFormat = _value_DefaultParagraphFormat == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_DefaultParagraphFormat = 2;
                }
                catch (Exception)
                {
                    _state_DefaultParagraphFormat = 2;
                }
            }
            value = _value_DefaultParagraphFormat;
            return _state_DefaultParagraphFormat == 1;
        }
        public ICachedParagraphFormat DefaultParagraphFormat
        {
            get
            {
                if (!_cacheBuilt_DefaultParagraphFormat)
                {
                    _cacheBuilt_DefaultParagraphFormat = true;
                    Microsoft.Office.Core.ParagraphFormat2 __v;
                    // The cached paragraph-format wrapper is built once and then shared by every
                    // caller.
                    if (TryGetDefaultParagraphFormat(out __v) && __v != null)
                        _cache_DefaultParagraphFormat = new CachedParagraphFormat(__v);
                }
                return _cache_DefaultParagraphFormat;
            }
        }
        public bool TryGetDefaultRunFormat(out Microsoft.Office.Core.TextRange2 value)
        {
            if (_state_DefaultRunFormat == 0)
            {
                try
                {
                    _value_DefaultRunFormat = TextFrameDefinition.DefaultRunFormat(_element);
                    _state_DefaultRunFormat = _value_DefaultRunFormat == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_DefaultRunFormat = 2;
                }
                catch (Exception)
                {
                    _state_DefaultRunFormat = 2;
                }
            }
            value = _value_DefaultRunFormat;
            return _state_DefaultRunFormat == 1;
        }
        public ICachedRunFormat DefaultRunFormat
        {
            get
            {
                if (!_cacheBuilt_DefaultRunFormat)
                {
                    _cacheBuilt_DefaultRunFormat = true;
                    Microsoft.Office.Core.TextRange2 __v;
                    // Like the other format wrappers, CachedRunFormat receives only the interop
                    // object and no back-reference to this frame.
                    if (TryGetDefaultRunFormat(out __v) && __v != null)
                        _cache_DefaultRunFormat = new CachedRunFormat(__v);
                }
                return _cache_DefaultRunFormat;
            }
        }
        public IReadOnlyList<ICachedParagraph> Paragraphs
        {
            get
            {
                if (!_materialized_Paragraphs)
                {
                    // Flagged before the try, so an exception results in a permanent null list
                    // rather than a retry.
                    _materialized_Paragraphs = true;
                    try
                    {
                        // A null collection from the helper also leaves the list null, so callers
                        // must not assume it is non-null.
                        var __items = TextFrameDefinition.Paragraphs(_element);
                        if (__items != null)
                        {
                            var __list = new List<CachedParagraph>();
                            var __i = 0;
                            // The index counts every source entry, including null ones, so each
                            // paragraph's index matches its position in the source collection.
                            foreach (var __src in __items)
                            {
                                // Null entries are skipped but still advance the index. For
                                // example, entries [p, null, q] produce two paragraphs with
                                // indices 0 and 2.
                                if (__src != null) __list.Add(new CachedParagraph(__src, ((ICachedTextFrame)this), __i));
                                __i++;
                            }
                            // Stored only after the whole loop finishes, so a mid-loop exception
                            // leaves no partial list.
                            _cache_Paragraphs = __list;
                        }
                    }
                    catch (System.Runtime.InteropServices.COMException)
                    {
                    }
                    catch (Exception)
                    {
                    }
                }
                // Returns the same list instance on every call once it has been built.
                return _cache_Paragraphs;
            }
        }

    }
}
