using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.PowerPoint;
using Microsoft.Office.Core;
using BelreVo.OfficeExtractor.PowerPoint.Core.Factories;
using BelreVo.Utilities.Atlas.Collections;
using BelreVo.OfficeExtractor.PowerPoint.Core.Infrastructure;
using BelreVo.OfficeExtractor.Utilities;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.Interop.AtlasLogging;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
  public sealed class CachedFontScheme : ICachedFontScheme {

    private readonly Microsoft.Office.Core.ThemeFontScheme _element;

    public CachedFontScheme(Microsoft.Office.Core.ThemeFontScheme element){
      _element = element;
    }

    public Microsoft.Office.Core.ThemeFontScheme Element { get { return _element; } }

    private byte _state_LatinMajorFont = 0;

    private string _value_LatinMajorFont;

    public bool TryGetLatinMajorFont(out string value){
      if (_state_LatinMajorFont == 0) {
        try {
          _value_LatinMajorFont = FontSchemeDefinition.LatinMajorFont( _element);
          _state_LatinMajorFont = _value_LatinMajorFont == null ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_LatinMajorFont = 2;
        } catch (Exception) {
          _state_LatinMajorFont = 2;
        }
      }
      value = _value_LatinMajorFont;
      return _state_LatinMajorFont == 1;
    }

    public string LatinMajorFont {
      get {
        TryGetLatinMajorFont(out var value);
        return value;
      }
    }

    private byte _state_LatinMinorFont = 0;

    private string _value_LatinMinorFont;

    public bool TryGetLatinMinorFont(out string value){
      if (_state_LatinMinorFont == 0) {
        try {
          _value_LatinMinorFont = FontSchemeDefinition.LatinMinorFont( _element);
          _state_LatinMinorFont = _value_LatinMinorFont == null ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_LatinMinorFont = 2;
        } catch (Exception) {
          _state_LatinMinorFont = 2;
        }
      }
      value = _value_LatinMinorFont;
      return _state_LatinMinorFont == 1;
    }

    public string LatinMinorFont {
      get {
        TryGetLatinMinorFont(out var value);
        return value;
      }
    }

    private byte _state_EastAsianMajorFont = 0;

    private string _value_EastAsianMajorFont;

    public bool TryGetEastAsianMajorFont(out string value){
      if (_state_EastAsianMajorFont == 0) {
        try {
          _value_EastAsianMajorFont = FontSchemeDefinition.EastAsianMajorFont( _element);
          _state_EastAsianMajorFont = _value_EastAsianMajorFont == null ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_EastAsianMajorFont = 2;
        } catch (Exception) {
          _state_EastAsianMajorFont = 2;
        }
      }
      value = _value_EastAsianMajorFont;
      return _state_EastAsianMajorFont == 1;
    }

    public string EastAsianMajorFont {
      get {
        TryGetEastAsianMajorFont(out var value);
        return value;
      }
    }

    private byte _state_EastAsianMinorFont = 0;

    private string _value_EastAsianMinorFont;

    public bool TryGetEastAsianMinorFont(out string value){
      if (_state_EastAsianMinorFont == 0) {
        try {
          _value_EastAsianMinorFont = FontSchemeDefinition.EastAsianMinorFont( _element);
          _state_EastAsianMinorFont = _value_EastAsianMinorFont == null ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_EastAsianMinorFont = 2;
        } catch (Exception) {
          _state_EastAsianMinorFont = 2;
        }
      }
      value = _value_EastAsianMinorFont;
      return _state_EastAsianMinorFont == 1;
    }

    public string EastAsianMinorFont {
      get {
        TryGetEastAsianMinorFont(out var value);
        return value;
      }
    }

    private byte _state_ComplexScriptMajorFont = 0;

    private string _value_ComplexScriptMajorFont;

    public bool TryGetComplexScriptMajorFont(out string value){
      if (_state_ComplexScriptMajorFont == 0) {
        try {
          _value_ComplexScriptMajorFont = FontSchemeDefinition.ComplexScriptMajorFont( _element);
          _state_ComplexScriptMajorFont = _value_ComplexScriptMajorFont == null ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_ComplexScriptMajorFont = 2;
        } catch (Exception) {
          _state_ComplexScriptMajorFont = 2;
        }
      }
      value = _value_ComplexScriptMajorFont;
      return _state_ComplexScriptMajorFont == 1;
    }

    public string ComplexScriptMajorFont {
      get {
        TryGetComplexScriptMajorFont(out var value);
        return value;
      }
    }

    private byte _state_ComplexScriptMinorFont = 0;

    private string _value_ComplexScriptMinorFont;

    public bool TryGetComplexScriptMinorFont(out string value){
      if (_state_ComplexScriptMinorFont == 0) {
        try {
          _value_ComplexScriptMinorFont = FontSchemeDefinition.ComplexScriptMinorFont( _element);
          _state_ComplexScriptMinorFont = _value_ComplexScriptMinorFont == null ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_ComplexScriptMinorFont = 2;
        } catch (Exception) {
          _state_ComplexScriptMinorFont = 2;
        }
      }
      value = _value_ComplexScriptMinorFont;
      return _state_ComplexScriptMinorFont == 1;
    }

    public string ComplexScriptMinorFont {
      get {
        TryGetComplexScriptMinorFont(out var value);
        return value;
      }
    }

  }
}
