using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.PowerPoint;
using Microsoft.Office.Core;
using BelreVo.OfficeExtractor.PowerPoint.Core.Factories;
using BelreVo.Utilities.Atlas.Collections;
using BelreVo.OfficeExtractor.PowerPoint.Core.Infrastructure;
using BelreVo.OfficeExtractor.Utilities;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.Interop.AtlasLogging;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
  public sealed class CachedFont : ICachedFont {

    private readonly Microsoft.Office.Core.Font2 _element_0;

    private readonly Microsoft.Office.Interop.PowerPoint.Font _element_1;

    public CachedFont(Microsoft.Office.Core.Font2 e0){
      _element_0 = e0;
    }

    public CachedFont(Microsoft.Office.Interop.PowerPoint.Font e0){
      _element_1 = e0;
    }

    private byte _state_Name = 0;

    private string _value_Name;

    public bool TryGetName(out string value){
      if (_state_Name == 0) {
        try {
          if(_element_0 != null){
            _value_Name = FontDefinition.Name( _element_0);
          } else if(_element_1 != null){
            _value_Name = FontDefinition.Name( _element_1);
          } else { _value_Name = null; }
          _state_Name = _value_Name == null ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_Name = 2;
        } catch (Exception) {
          _state_Name = 2;
        }
      }
      value = _value_Name;
      return _state_Name == 1;
    }

    public string Name {
      get {
        TryGetName(out var value);
        return value;
      }
    }

    private byte _state_NameFarEast = 0;

    private string _value_NameFarEast;

    public bool TryGetNameFarEast(out string value){
      if (_state_NameFarEast == 0) {
        try {
          if(_element_0 != null){
            _value_NameFarEast = FontDefinition.NameFarEast( _element_0);
          } else if(_element_1 != null){
            _value_NameFarEast = FontDefinition.NameFarEast( _element_1);
          } else { _value_NameFarEast = null; }
          _state_NameFarEast = _value_NameFarEast == null ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_NameFarEast = 2;
        } catch (Exception) {
          _state_NameFarEast = 2;
        }
      }
      value = _value_NameFarEast;
      return _state_NameFarEast == 1;
    }

    public string NameFarEast {
      get {
        TryGetNameFarEast(out var value);
        return value;
      }
    }

    private byte _state_NameComplexScript = 0;

    private string _value_NameComplexScript;

    public bool TryGetNameComplexScript(out string value){
      if (_state_NameComplexScript == 0) {
        try {
          if(_element_0 != null){
            _value_NameComplexScript = FontDefinition.NameComplexScript( _element_0);
          } else if(_element_1 != null){
            _value_NameComplexScript = FontDefinition.NameComplexScript( _element_1);
          } else { _value_NameComplexScript = null; }
          _state_NameComplexScript = _value_NameComplexScript == null ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_NameComplexScript = 2;
        } catch (Exception) {
          _state_NameComplexScript = 2;
        }
      }
      value = _value_NameComplexScript;
      return _state_NameComplexScript == 1;
    }

    public string NameComplexScript {
      get {
        TryGetNameComplexScript(out var value);
        return value;
      }
    }

    private byte _state_Size = 0;

    private float? _value_Size;

    public bool TryGetSize(out float? value){
      if (_state_Size == 0) {
        try {
          if(_element_0 != null){
            _value_Size = FontDefinition.Size( _element_0);
          } else if(_element_1 != null){
            _value_Size = FontDefinition.Size( _element_1);
          } else { _value_Size = default(float?); }
          _state_Size = !(_value_Size is float _inner_Size0) ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_Size = 2;
        } catch (Exception) {
          _state_Size = 2;
        }
      }
      value = _value_Size;
      return _state_Size == 1;
    }

    public float? Size {
      get {
        TryGetSize(out var value);
        return value;
      }
    }

    private byte _state_Bold = 0;

    private bool? _value_Bold;

    public bool TryGetBold(out bool? value){
      if (_state_Bold == 0) {
        try {
          if(_element_0 != null){
            _value_Bold = FontDefinition.Bold( _element_0);
          } else if(_element_1 != null){
            _value_Bold = FontDefinition.Bold( _element_1);
          } else { _value_Bold = default(bool?); }
          _state_Bold = !(_value_Bold is bool _inner_Bold1) ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_Bold = 2;
        } catch (Exception) {
          _state_Bold = 2;
        }
      }
      value = _value_Bold;
      return _state_Bold == 1;
    }

    public bool? Bold {
      get {
        TryGetBold(out var value);
        return value;
      }
    }

    private byte _state_Italic = 0;

    private bool? _value_Italic;

    public bool TryGetItalic(out bool? value){
      if (_state_Italic == 0) {
        try {
          if(_element_0 != null){
            _value_Italic = FontDefinition.Italic( _element_0);
          } else if(_element_1 != null){
            _value_Italic = FontDefinition.Italic( _element_1);
          } else { _value_Italic = default(bool?); }
          _state_Italic = !(_value_Italic is bool _inner_Italic2) ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_Italic = 2;
        } catch (Exception) {
          _state_Italic = 2;
        }
      }
      value = _value_Italic;
      return _state_Italic == 1;
    }

    public bool? Italic {
      get {
        TryGetItalic(out var value);
        return value;
      }
    }

    private byte _state_Underline = 0;

    private bool? _value_Underline;

    public bool TryGetUnderline(out bool? value){
      if (_state_Underline == 0) {
        try {
          if(_element_0 != null){
            _value_Underline = FontDefinition.Underline( _element_0);
          } else if(_element_1 != null){
            _value_Underline = FontDefinition.Underline( _element_1);
          } else { _value_Underline = default(bool?); }
          _state_Underline = !(_value_Underline is bool _inner_Underline3) ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_Underline = 2;
        } catch (Exception) {
          _state_Underline = 2;
        }
      }
      value = _value_Underline;
      return _state_Underline == 1;
    }

    public bool? Underline {
      get {
        TryGetUnderline(out var value);
        return value;
      }
    }

    private byte _state_UnderlineStyle = 0;

    private UnderlineStyle? _value_UnderlineStyle;

    public bool TryGetUnderlineStyle(out UnderlineStyle? value){
      if (_state_UnderlineStyle == 0) {
        try {
          if(_element_0 != null){
            _value_UnderlineStyle = FontDefinition.UnderlineStyle( _element_0);
          } else if(_element_1 != null){
            _value_UnderlineStyle = FontDefinition.UnderlineStyle( _element_1);
          } else { _value_UnderlineStyle = default(UnderlineStyle?); }
          _state_UnderlineStyle = !(_value_UnderlineStyle is UnderlineStyle _inner_UnderlineStyle4) ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_UnderlineStyle = 2;
        } catch (Exception) {
          _state_UnderlineStyle = 2;
        }
      }
      value = _value_UnderlineStyle;
      return _state_UnderlineStyle == 1;
    }

    public UnderlineStyle? UnderlineStyle {
      get {
        TryGetUnderlineStyle(out var value);
        return value;
      }
    }

    private byte _state_Superscript = 0;

    private bool? _value_Superscript;

    public bool TryGetSuperscript(out bool? value){
      if (_state_Superscript == 0) {
        try {
          if(_element_0 != null){
            _value_Superscript = FontDefinition.Superscript( _element_0);
          } else if(_element_1 != null){
            _value_Superscript = FontDefinition.Superscript( _element_1);
          } else { _value_Superscript = default(bool?); }
          _state_Superscript = !(_value_Superscript is bool _inner_Superscript5) ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_Superscript = 2;
        } catch (Exception) {
          _state_Superscript = 2;
        }
      }
      value = _value_Superscript;
      return _state_Superscript == 1;
    }

    public bool? Superscript {
      get {
        TryGetSuperscript(out var value);
        return value;
      }
    }

    private byte _state_Subscript = 0;

    private bool? _value_Subscript;

    public bool TryGetSubscript(out bool? value){
      if (_state_Subscript == 0) {
        try {
          if(_element_0 != null){
            _value_Subscript = FontDefinition.Subscript( _element_0);
          } else if(_element_1 != null){
            _value_Subscript = FontDefinition.Subscript( _element_1);
          } else { _value_Subscript = default(bool?); }
          _state_Subscript = !(_value_Subscript is bool _inner_Subscript6) ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_Subscript = 2;
        } catch (Exception) {
          _state_Subscript = 2;
        }
      }
      value = _value_Subscript;
      return _state_Subscript == 1;
    }

    public bool? Subscript {
      get {
        TryGetSubscript(out var value);
        return value;
      }
    }

    private byte _state_StrikeThrough = 0;

    private bool? _value_StrikeThrough;

    public bool TryGetStrikeThrough(out bool? value){
      if (_state_StrikeThrough == 0) {
        try {
          if(_element_0 != null){
            _value_StrikeThrough = FontDefinition.StrikeThrough( _element_0);
          } else if(_element_1 != null){
            _value_StrikeThrough = FontDefinition.StrikeThrough( _element_1);
          } else { _value_StrikeThrough = default(bool?); }
          _state_StrikeThrough = !(_value_StrikeThrough is bool _inner_StrikeThrough7) ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_StrikeThrough = 2;
        } catch (Exception) {
          _state_StrikeThrough = 2;
        }
      }
      value = _value_StrikeThrough;
      return _state_StrikeThrough == 1;
    }

    public bool? StrikeThrough {
      get {
        TryGetStrikeThrough(out var value);
        return value;
      }
    }

    private byte _state_DoubleStrikeThrough = 0;

    private bool? _value_DoubleStrikeThrough;

    public bool TryGetDoubleStrikeThrough(out bool? value){
      if (_state_DoubleStrikeThrough == 0) {
        try {
          if(_element_0 != null){
            _value_DoubleStrikeThrough = FontDefinition.DoubleStrikeThrough( _element_0);
          } else if(_element_1 != null){
            _value_DoubleStrikeThrough = FontDefinition.DoubleStrikeThrough( _element_1);
          } else { _value_DoubleStrikeThrough = default(bool?); }
          _state_DoubleStrikeThrough = !(_value_DoubleStrikeThrough is bool _inner_DoubleStrikeThrough8) ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_DoubleStrikeThrough = 2;
        } catch (Exception) {
          _state_DoubleStrikeThrough = 2;
        }
      }
      value = _value_DoubleStrikeThrough;
      return _state_DoubleStrikeThrough == 1;
    }

    public bool? DoubleStrikeThrough {
      get {
        TryGetDoubleStrikeThrough(out var value);
        return value;
      }
    }

    private byte _state_SmallCaps = 0;

    private bool? _value_SmallCaps;

    public bool TryGetSmallCaps(out bool? value){
      if (_state_SmallCaps == 0) {
        try {
          if(_element_0 != null){
            _value_SmallCaps = FontDefinition.SmallCaps( _element_0);
          } else if(_element_1 != null){
            _value_SmallCaps = FontDefinition.SmallCaps( _element_1);
          } else { _value_SmallCaps = default(bool?); }
          _state_SmallCaps = !(_value_SmallCaps is bool _inner_SmallCaps9) ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_SmallCaps = 2;
        } catch (Exception) {
          _state_SmallCaps = 2;
        }
      }
      value = _value_SmallCaps;
      return _state_SmallCaps == 1;
    }

    public bool? SmallCaps {
      get {
        TryGetSmallCaps(out var value);
        return value;
      }
    }

    private byte _state_AllCaps = 0;

    private bool? _value_AllCaps;

    public bool TryGetAllCaps(out bool? value){
      if (_state_AllCaps == 0) {
        try {
          if(_element_0 != null){
            _value_AllCaps = FontDefinition.AllCaps( _element_0);
          } else if(_element_1 != null){
            _value_AllCaps = FontDefinition.AllCaps( _element_1);
          } else { _value_AllCaps = default(bool?); }
          _state_AllCaps = !(_value_AllCaps is bool _inner_AllCaps10) ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_AllCaps = 2;
        } catch (Exception) {
          _state_AllCaps = 2;
        }
      }
      value = _value_AllCaps;
      return _state_AllCaps == 1;
    }

    public bool? AllCaps {
      get {
        TryGetAllCaps(out var value);
        return value;
      }
    }

    private bool _cacheBuilt_Fill = false;

    private global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedFillFormat _cache_Fill;

    public ICachedFillFormat Fill {
      get {
        if (!_cacheBuilt_Fill) {
          _cacheBuilt_Fill = true;
          if(_element_0 != null){
            try {
              var obj1 = FontDefinition.Fill( _element_0);
              if(obj1 != null){ _cache_Fill = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedFillFormat(obj1); }
            } catch (COMException) {
            }
            catch (Exception) {
            }
          } else if(_element_1 != null){
            try {
              var obj4 = FontDefinition.Fill( _element_1);
              if(obj4 != null){ _cache_Fill = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedFillFormat(obj4); }
            } catch (COMException) {
            }
            catch (Exception) {
            }
          }
        }
        return _cache_Fill;
      }
    }

    private bool _cacheBuilt_Glow = false;

    private global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedGlowFormat _cache_Glow;

    public ICachedGlowFormat Glow {
      get {
        if (!_cacheBuilt_Glow) {
          _cacheBuilt_Glow = true;
          if(_element_0 != null){
            try {
              var obj2 = FontDefinition.Glow( _element_0);
              if(obj2 != null){ _cache_Glow = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedGlowFormat(obj2); }
            } catch (COMException) {
            }
            catch (Exception) {
            }
          } else if(_element_1 != null){
            try {
              var obj5 = FontDefinition.Glow( _element_1);
              if(obj5 != null){ _cache_Glow = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedGlowFormat(obj5); }
            } catch (COMException) {
            }
            catch (Exception) {
            }
          }
        }
        return _cache_Glow;
      }
    }

    private bool _cacheBuilt_Shadow = false;

    private global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedShadowFormat _cache_Shadow;

    public ICachedShadowFormat Shadow {
      get {
        if (!_cacheBuilt_Shadow) {
          _cacheBuilt_Shadow = true;
          if(_element_0 != null){
            try {
              var obj3 = FontDefinition.Shadow( _element_0);
              if(obj3 != null){ _cache_Shadow = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedShadowFormat(obj3); }
            } catch (COMException) {
            }
            catch (Exception) {
            }
          } else if(_element_1 != null){
            try {
              var obj6 = FontDefinition.Shadow( _element_1);
              if(obj6 != null){ _cache_Shadow = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedShadowFormat(obj6); }
            } catch (COMException) {
            }
            catch (Exception) {
            }
          }
        }
        return _cache_Shadow;
      }
    }

    private bool _cacheBuilt_UnderlineColor = false;

    private global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedColorFormat _cache_UnderlineColor;

    public ICachedColorFormat UnderlineColor {
      get {
        if (!_cacheBuilt_UnderlineColor) {
          _cacheBuilt_UnderlineColor = true;
          if(_element_0 != null){
            try {
              var obj7 = FontDefinition.UnderlineColor( _element_0);
              if(obj7 != null){ _cache_UnderlineColor = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedColorFormat(obj7); }
            } catch (COMException) {
            }
            catch (Exception) {
            }
          } else if(_element_1 != null){
            try {
              var obj9 = FontDefinition.UnderlineColor( _element_1);
              if(obj9 != null){ _cache_UnderlineColor = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedColorFormat(obj9); }
            } catch (COMException) {
            }
            catch (Exception) {
            }
          }
        }
        return _cache_UnderlineColor;
      }
    }

    private bool _cacheBuilt_Highlight = false;

    private global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedColorFormat _cache_Highlight;

    public ICachedColorFormat Highlight {
      get {
        if (!_cacheBuilt_Highlight) {
          _cacheBuilt_Highlight = true;
          if(_element_0 != null){
            try {
              var obj8 = FontDefinition.Highlight( _element_0);
              if(obj8 != null){ _cache_Highlight = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedColorFormat(obj8); }
            } catch (COMException) {
            }
            catch (Exception) {
            }
          } else if(_element_1 != null){
            try {
              var obj10 = FontDefinition.Highlight( _element_1);
              if(obj10 != null){ _cache_Highlight = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedColorFormat(obj10); }
            } catch (COMException) {
            }
            catch (Exception) {
            }
          }
        }
        return _cache_Highlight;
      }
    }

  }
}
