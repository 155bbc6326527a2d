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
  public sealed class CachedGlowFormat : ICachedGlowFormat {

    private readonly Microsoft.Office.Core.GlowFormat _element;

    public CachedGlowFormat(Microsoft.Office.Core.GlowFormat element){
      _element = element;
    }

    public Microsoft.Office.Core.GlowFormat Element { get { return _element; } }

    private byte _state_Radius = 0;

    private float? _value_Radius;

    public bool TryGetRadius(out float? value){
      if (_state_Radius == 0) {
        try {
          _value_Radius = GlowFormatDefinition.Radius( _element);
          _state_Radius = !(_value_Radius is float _inner_Radius0) ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_Radius = 2;
        } catch (Exception) {
          _state_Radius = 2;
        }
      }
      value = _value_Radius;
      return _state_Radius == 1;
    }

    public float? Radius {
      get {
        TryGetRadius(out var value);
        return value;
      }
    }

    private byte _state_Transparency = 0;

    private float? _value_Transparency;

    public bool TryGetTransparency(out float? value){
      if (_state_Transparency == 0) {
        try {
          _value_Transparency = GlowFormatDefinition.Transparency( _element);
          _state_Transparency = !(_value_Transparency is float _inner_Transparency1) ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_Transparency = 2;
        } catch (Exception) {
          _state_Transparency = 2;
        }
      }
      value = _value_Transparency;
      return _state_Transparency == 1;
    }

    public float? Transparency {
      get {
        TryGetTransparency(out var value);
        return value;
      }
    }

    private byte _state_Color = 0;

    private Microsoft.Office.Core.ColorFormat _value_Color;

    public bool TryGetColor(out Microsoft.Office.Core.ColorFormat value){
      if (_state_Color == 0) {
        try {
          _value_Color = GlowFormatDefinition.Color( _element);
          _state_Color = _value_Color == null ? (byte)2 : (byte)1;
        } catch (COMException) {
          _state_Color = 2;
        } catch (Exception) {
          _state_Color = 2;
        }
      }
      value = _value_Color;
      return _state_Color == 1;
    }

    private bool _cacheBuilt_Color = false;

    private global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedColorFormat _cache_Color;

    public ICachedColorFormat Color {
      get {
        if (!_cacheBuilt_Color) {
          _cacheBuilt_Color = true;
          if(TryGetColor(out var value0) && (value0 is Microsoft.Office.Core.ColorFormat _inner_Color2)){
            _cache_Color = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedColorFormat(value0);
          }
        }
        return _cache_Color;
      }
    }

  }
}
