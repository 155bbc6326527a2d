using System;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// This class provides attribute caching for <see cref="Microsoft.Office.Core.ParagraphFormat2"/>.
    ///
    /// @Generated
    /// </summary>
    public sealed class CachedParagraphFormat : ICachedParagraphFormat
    {
        private readonly Microsoft.Office.Core.ParagraphFormat2 _element_0;
        private readonly Microsoft.Office.Interop.PowerPoint.ParagraphFormat _element_1;

        public CachedParagraphFormat(Microsoft.Office.Core.ParagraphFormat2 e0)
        {
            _element_0 = e0;
        }

        public CachedParagraphFormat(Microsoft.Office.Interop.PowerPoint.ParagraphFormat e0)
        {
            _element_1 = e0;
        }

        private byte _state_Alignment;
        private BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ParagraphAlignment? _value_Alignment;

        public bool TryGetAlignment(out BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ParagraphAlignment? value)
        {
            if (_state_Alignment == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_Alignment = ParagraphFormatDefinition.Alignment(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_Alignment = ParagraphFormatDefinition.Alignment(_element_1);
                    }
                    else
                    {
                        _value_Alignment = null;
                    }

                    _state_Alignment = _value_Alignment == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Alignment = 2;
                }
                catch (Exception)
                {
                    _state_Alignment = 2;
                }
            }

            value = _value_Alignment;
            return _state_Alignment == 1;
        }
        
        public BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ParagraphAlignment? Alignment
        {
            get
            {
                this.TryGetAlignment(out var result);
                return result;
            }
        }

        private byte _state_SpaceBefore;
        private float? _value_SpaceBefore;

        public bool TryGetSpaceBefore(out float? value)
        {
            if (_state_SpaceBefore == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_SpaceBefore = ParagraphFormatDefinition.SpaceBefore(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_SpaceBefore = ParagraphFormatDefinition.SpaceBefore(_element_1);
                    }
                    else
                    {
                        _value_SpaceBefore = null;
                    }

                    _state_SpaceBefore = _value_SpaceBefore == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_SpaceBefore = 2;
                }
                catch (Exception)
                {
                    _state_SpaceBefore = 2;
                }
            }

            value = _value_SpaceBefore;
            return _state_SpaceBefore == 1;
        }
        
        public float? SpaceBefore
        {
            get
            {
                this.TryGetSpaceBefore(out var result);
                return result;
            }
        }

        private byte _state_SpaceAfter;
        private float? _value_SpaceAfter;

        public bool TryGetSpaceAfter(out float? value)
        {
            if (_state_SpaceAfter == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_SpaceAfter = ParagraphFormatDefinition.SpaceAfter(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_SpaceAfter = ParagraphFormatDefinition.SpaceAfter(_element_1);
                    }
                    else
                    {
                        _value_SpaceAfter = null;
                    }

                    _state_SpaceAfter = _value_SpaceAfter == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_SpaceAfter = 2;
                }
                catch (Exception)
                {
                    _state_SpaceAfter = 2;
                }
            }

            value = _value_SpaceAfter;
            return _state_SpaceAfter == 1;
        }
        
        public float? SpaceAfter
        {
            get
            {
                this.TryGetSpaceAfter(out var result);
                return result;
            }
        }

        private byte _state_SpaceWithin;
        private float? _value_SpaceWithin;

        public bool TryGetSpaceWithin(out float? value)
        {
            if (_state_SpaceWithin == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_SpaceWithin = ParagraphFormatDefinition.SpaceWithin(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_SpaceWithin = ParagraphFormatDefinition.SpaceWithin(_element_1);
                    }
                    else
                    {
                        _value_SpaceWithin = null;
                    }

                    _state_SpaceWithin = _value_SpaceWithin == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_SpaceWithin = 2;
                }
                catch (Exception)
                {
                    _state_SpaceWithin = 2;
                }
            }

            value = _value_SpaceWithin;
            return _state_SpaceWithin == 1;
        }
        
        public float? SpaceWithin
        {
            get
            {
                this.TryGetSpaceWithin(out var result);
                return result;
            }
        }

        private byte _state_IndentLevel;
        private int? _value_IndentLevel;

        public bool TryGetIndentLevel(out int? value)
        {
            if (_state_IndentLevel == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_IndentLevel = ParagraphFormatDefinition.IndentLevel(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_IndentLevel = ParagraphFormatDefinition.IndentLevel(_element_1);
                    }
                    else
                    {
                        _value_IndentLevel = null;
                    }

                    _state_IndentLevel = _value_IndentLevel == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_IndentLevel = 2;
                }
                catch (Exception)
                {
                    _state_IndentLevel = 2;
                }
            }

            value = _value_IndentLevel;
            return _state_IndentLevel == 1;
        }
        
        public int? IndentLevel
        {
            get
            {
                this.TryGetIndentLevel(out var result);
                return result;
            }
        }

        private byte _state_FirstLineIndent;
        private float? _value_FirstLineIndent;

        public bool TryGetFirstLineIndent(out float? value)
        {
            if (_state_FirstLineIndent == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_FirstLineIndent = ParagraphFormatDefinition.FirstLineIndent(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_FirstLineIndent = ParagraphFormatDefinition.FirstLineIndent(_element_1);
                    }
                    else
                    {
                        _value_FirstLineIndent = null;
                    }

                    _state_FirstLineIndent = _value_FirstLineIndent == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_FirstLineIndent = 2;
                }
                catch (Exception)
                {
                    _state_FirstLineIndent = 2;
                }
            }

            value = _value_FirstLineIndent;
            return _state_FirstLineIndent == 1;
        }
        
        public float? FirstLineIndent
        {
            get
            {
                this.TryGetFirstLineIndent(out var result);
                return result;
            }
        }

        private byte _state_LeftIndent;
        private float? _value_LeftIndent;

        public bool TryGetLeftIndent(out float? value)
        {
            if (_state_LeftIndent == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_LeftIndent = ParagraphFormatDefinition.LeftIndent(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_LeftIndent = ParagraphFormatDefinition.LeftIndent(_element_1);
                    }
                    else
                    {
                        _value_LeftIndent = null;
                    }

                    _state_LeftIndent = _value_LeftIndent == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_LeftIndent = 2;
                }
                catch (Exception)
                {
                    _state_LeftIndent = 2;
                }
            }

            value = _value_LeftIndent;
            return _state_LeftIndent == 1;
        }
        
        public float? LeftIndent
        {
            get
            {
                this.TryGetLeftIndent(out var result);
                return result;
            }
        }

        private byte _state_RightIndent;
        private float? _value_RightIndent;

        public bool TryGetRightIndent(out float? value)
        {
            if (_state_RightIndent == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_RightIndent = ParagraphFormatDefinition.RightIndent(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_RightIndent = ParagraphFormatDefinition.RightIndent(_element_1);
                    }
                    else
                    {
                        _value_RightIndent = null;
                    }

                    _state_RightIndent = _value_RightIndent == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_RightIndent = 2;
                }
                catch (Exception)
                {
                    _state_RightIndent = 2;
                }
            }

            value = _value_RightIndent;
            return _state_RightIndent == 1;
        }
        
        public float? RightIndent
        {
            get
            {
                this.TryGetRightIndent(out var result);
                return result;
            }
        }

        private byte _state_WordWrap;
        private bool? _value_WordWrap;

        public bool TryGetWordWrap(out bool? value)
        {
            if (_state_WordWrap == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_WordWrap = ParagraphFormatDefinition.WordWrap(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_WordWrap = ParagraphFormatDefinition.WordWrap(_element_1);
                    }
                    else
                    {
                        _value_WordWrap = null;
                    }

                    _state_WordWrap = _value_WordWrap == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_WordWrap = 2;
                }
                catch (Exception)
                {
                    _state_WordWrap = 2;
                }
            }

            value = _value_WordWrap;
            return _state_WordWrap == 1;
        }
        
        public bool? WordWrap
        {
            get
            {
                this.TryGetWordWrap(out var result);
                return result;
            }
        }

        private byte _state_HangingPunctuation;
        private bool? _value_HangingPunctuation;

        public bool TryGetHangingPunctuation(out bool? value)
        {
            if (_state_HangingPunctuation == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_HangingPunctuation = ParagraphFormatDefinition.HangingPunctuation(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_HangingPunctuation = ParagraphFormatDefinition.HangingPunctuation(_element_1);
                    }
                    else
                    {
                        _value_HangingPunctuation = null;
                    }

                    _state_HangingPunctuation = _value_HangingPunctuation == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_HangingPunctuation = 2;
                }
                catch (Exception)
                {
                    _state_HangingPunctuation = 2;
                }
            }

            value = _value_HangingPunctuation;
            return _state_HangingPunctuation == 1;
        }
        
        public bool? HangingPunctuation
        {
            get
            {
                this.TryGetHangingPunctuation(out var result);
                return result;
            }
        }

        private byte _state_FarEastLineBreakControl;
        private bool? _value_FarEastLineBreakControl;

        public bool TryGetFarEastLineBreakControl(out bool? value)
        {
            if (_state_FarEastLineBreakControl == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_FarEastLineBreakControl = ParagraphFormatDefinition.FarEastLineBreakControl(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_FarEastLineBreakControl = ParagraphFormatDefinition.FarEastLineBreakControl(_element_1);
                    }
                    else
                    {
                        _value_FarEastLineBreakControl = null;
                    }

                    _state_FarEastLineBreakControl = _value_FarEastLineBreakControl == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_FarEastLineBreakControl = 2;
                }
                catch (Exception)
                {
                    _state_FarEastLineBreakControl = 2;
                }
            }

            value = _value_FarEastLineBreakControl;
            return _state_FarEastLineBreakControl == 1;
        }
        
        public bool? FarEastLineBreakControl
        {
            get
            {
                this.TryGetFarEastLineBreakControl(out var result);
                return result;
            }
        }

        private byte _state_LineRuleBefore;
        private bool? _value_LineRuleBefore;

        public bool TryGetLineRuleBefore(out bool? value)
        {
            if (_state_LineRuleBefore == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_LineRuleBefore = ParagraphFormatDefinition.LineRuleBefore(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_LineRuleBefore = ParagraphFormatDefinition.LineRuleBefore(_element_1);
                    }
                    else
                    {
                        _value_LineRuleBefore = null;
                    }

                    _state_LineRuleBefore = _value_LineRuleBefore == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_LineRuleBefore = 2;
                }
                catch (Exception)
                {
                    _state_LineRuleBefore = 2;
                }
            }

            value = _value_LineRuleBefore;
            return _state_LineRuleBefore == 1;
        }
        
        public bool? LineRuleBefore
        {
            get
            {
                this.TryGetLineRuleBefore(out var result);
                return result;
            }
        }

        private byte _state_LineRuleAfter;
        private bool? _value_LineRuleAfter;

        public bool TryGetLineRuleAfter(out bool? value)
        {
            if (_state_LineRuleAfter == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_LineRuleAfter = ParagraphFormatDefinition.LineRuleAfter(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_LineRuleAfter = ParagraphFormatDefinition.LineRuleAfter(_element_1);
                    }
                    else
                    {
                        _value_LineRuleAfter = null;
                    }

                    _state_LineRuleAfter = _value_LineRuleAfter == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_LineRuleAfter = 2;
                }
                catch (Exception)
                {
                    _state_LineRuleAfter = 2;
                }
            }

            value = _value_LineRuleAfter;
            return _state_LineRuleAfter == 1;
        }
        
        public bool? LineRuleAfter
        {
            get
            {
                this.TryGetLineRuleAfter(out var result);
                return result;
            }
        }

        private byte _state_LineRuleWithin;
        private bool? _value_LineRuleWithin;

        public bool TryGetLineRuleWithin(out bool? value)
        {
            if (_state_LineRuleWithin == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_LineRuleWithin = ParagraphFormatDefinition.LineRuleWithin(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_LineRuleWithin = ParagraphFormatDefinition.LineRuleWithin(_element_1);
                    }
                    else
                    {
                        _value_LineRuleWithin = null;
                    }

                    _state_LineRuleWithin = _value_LineRuleWithin == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_LineRuleWithin = 2;
                }
                catch (Exception)
                {
                    _state_LineRuleWithin = 2;
                }
            }

            value = _value_LineRuleWithin;
            return _state_LineRuleWithin == 1;
        }
        
        public bool? LineRuleWithin
        {
            get
            {
                this.TryGetLineRuleWithin(out var result);
                return result;
            }
        }

        private byte _state_TextDirection;
        private BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.TextDirection? _value_TextDirection;

        public bool TryGetTextDirection(out BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.TextDirection? value)
        {
            if (_state_TextDirection == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_TextDirection = ParagraphFormatDefinition.TextDirection(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_TextDirection = ParagraphFormatDefinition.TextDirection(_element_1);
                    }
                    else
                    {
                        _value_TextDirection = null;
                    }

                    _state_TextDirection = _value_TextDirection == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_TextDirection = 2;
                }
                catch (Exception)
                {
                    _state_TextDirection = 2;
                }
            }

            value = _value_TextDirection;
            return _state_TextDirection == 1;
        }
        
        public BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.TextDirection? TextDirection
        {
            get
            {
                this.TryGetTextDirection(out var result);
                return result;
            }
        }

        private byte _state_BaseLineAlignment;
        private BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.BaselineAlignment? _value_BaseLineAlignment;

        public bool TryGetBaseLineAlignment(out BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.BaselineAlignment? value)
        {
            if (_state_BaseLineAlignment == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_BaseLineAlignment = ParagraphFormatDefinition.BaseLineAlignment(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_BaseLineAlignment = ParagraphFormatDefinition.BaseLineAlignment(_element_1);
                    }
                    else
                    {
                        _value_BaseLineAlignment = null;
                    }

                    _state_BaseLineAlignment = _value_BaseLineAlignment == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_BaseLineAlignment = 2;
                }
                catch (Exception)
                {
                    _state_BaseLineAlignment = 2;
                }
            }

            value = _value_BaseLineAlignment;
            return _state_BaseLineAlignment == 1;
        }
        
        public BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.BaselineAlignment? BaseLineAlignment
        {
            get
            {
                this.TryGetBaseLineAlignment(out var result);
                return result;
            }
        }

        private bool _cacheBuilt_BulletFormat;
        private CachedBulletFormat _cache_BulletFormat;

        public ICachedBulletFormat BulletFormat
        {
            get
            {
                if (!_cacheBuilt_BulletFormat)
                {
                    _cacheBuilt_BulletFormat = true;

                    if (_element_0 != null)
                    {
                        try
                        {
                            var element = ParagraphFormatDefinition.BulletFormat(_element_0);
                            if (element != null)
                            {
                                _cache_BulletFormat = new CachedBulletFormat(element);
                            }
                        }
                        catch (System.Runtime.InteropServices.COMException)
                        {
                        }
                        catch (Exception)
                        {
                        }
                    }
                    else if (_element_1 != null)
                    {
                        try
                        {
                            var element = ParagraphFormatDefinition.BulletFormat(_element_1);
                            if (element != null)
                            {
                                _cache_BulletFormat = new CachedBulletFormat(element);
                            }
                        }
                        catch (System.Runtime.InteropServices.COMException)
                        {
                        }
                        catch (Exception)
                        {
                        }
                    }
                }

                return _cache_BulletFormat;
            }
        }
    }
}
