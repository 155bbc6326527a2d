using System;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// This class provides attribute caching for <see cref="Microsoft.Office.Interop.PowerPoint.PictureFormat"/>.
    ///
    /// @Generated
    /// </summary>
    public sealed class CachedPictureFormat : ICachedPictureFormat
    {
        private readonly Microsoft.Office.Interop.PowerPoint.PictureFormat _element;

        public CachedPictureFormat(Microsoft.Office.Interop.PowerPoint.PictureFormat element)
        {
            _element = element;
        }
        
        public Microsoft.Office.Interop.PowerPoint.PictureFormat Element
        {
            get { return _element; }
        }

        private byte _state_Brightness;
        private float? _value_Brightness;

        public bool TryGetBrightness(out float? value)
        {
            if (_state_Brightness == 0)
            {
                try
                {
                    _value_Brightness = PictureFormatDefinition.Brightness(_element);
                    _state_Brightness = _value_Brightness == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Brightness = 2;
                }
                catch (Exception)
                {
                    _state_Brightness = 2;
                }
            }

            value = _value_Brightness;
            return _state_Brightness == 1;
        }
        
        public float? Brightness
        {
            get
            {
                this.TryGetBrightness(out var result);
                return result;
            }
        }

        private byte _state_Contrast;
        private float? _value_Contrast;

        public bool TryGetContrast(out float? value)
        {
            if (_state_Contrast == 0)
            {
                try
                {
                    _value_Contrast = PictureFormatDefinition.Contrast(_element);
                    _state_Contrast = _value_Contrast == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Contrast = 2;
                }
                catch (Exception)
                {
                    _state_Contrast = 2;
                }
            }

            value = _value_Contrast;
            return _state_Contrast == 1;
        }
        
        public float? Contrast
        {
            get
            {
                this.TryGetContrast(out var result);
                return result;
            }
        }

        private byte _state_CropLeft;
        private float? _value_CropLeft;

        public bool TryGetCropLeft(out float? value)
        {
            if (_state_CropLeft == 0)
            {
                try
                {
                    _value_CropLeft = PictureFormatDefinition.CropLeft(_element);
                    _state_CropLeft = _value_CropLeft == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_CropLeft = 2;
                }
                catch (Exception)
                {
                    _state_CropLeft = 2;
                }
            }

            value = _value_CropLeft;
            return _state_CropLeft == 1;
        }
        
        public float? CropLeft
        {
            get
            {
                this.TryGetCropLeft(out var result);
                return result;
            }
        }

        private byte _state_CropTop;
        private float? _value_CropTop;

        public bool TryGetCropTop(out float? value)
        {
            if (_state_CropTop == 0)
            {
                try
                {
                    _value_CropTop = PictureFormatDefinition.CropTop(_element);
                    _state_CropTop = _value_CropTop == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_CropTop = 2;
                }
                catch (Exception)
                {
                    _state_CropTop = 2;
                }
            }

            value = _value_CropTop;
            return _state_CropTop == 1;
        }
        
        public float? CropTop
        {
            get
            {
                this.TryGetCropTop(out var result);
                return result;
            }
        }

        private byte _state_CropRight;
        private float? _value_CropRight;

        public bool TryGetCropRight(out float? value)
        {
            if (_state_CropRight == 0)
            {
                try
                {
                    _value_CropRight = PictureFormatDefinition.CropRight(_element);
                    _state_CropRight = _value_CropRight == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_CropRight = 2;
                }
                catch (Exception)
                {
                    _state_CropRight = 2;
                }
            }

            value = _value_CropRight;
            return _state_CropRight == 1;
        }
        
        public float? CropRight
        {
            get
            {
                this.TryGetCropRight(out var result);
                return result;
            }
        }

        private byte _state_CropBottom;
        private float? _value_CropBottom;

        public bool TryGetCropBottom(out float? value)
        {
            if (_state_CropBottom == 0)
            {
                try
                {
                    _value_CropBottom = PictureFormatDefinition.CropBottom(_element);
                    _state_CropBottom = _value_CropBottom == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_CropBottom = 2;
                }
                catch (Exception)
                {
                    _state_CropBottom = 2;
                }
            }

            value = _value_CropBottom;
            return _state_CropBottom == 1;
        }
        
        public float? CropBottom
        {
            get
            {
                this.TryGetCropBottom(out var result);
                return result;
            }
        }

        private byte _state_ColorType;
        private BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.PictureColorType? _value_ColorType;

        public bool TryGetColorType(out BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.PictureColorType? value)
        {
            if (_state_ColorType == 0)
            {
                try
                {
                    _value_ColorType = PictureFormatDefinition.ColorType(_element);
                    _state_ColorType = _value_ColorType == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_ColorType = 2;
                }
                catch (Exception)
                {
                    _state_ColorType = 2;
                }
            }

            value = _value_ColorType;
            return _state_ColorType == 1;
        }
        
        public BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.PictureColorType? ColorType
        {
            get
            {
                this.TryGetColorType(out var result);
                return result;
            }
        }

        private byte _state_TransparencyColor;
        private string _value_TransparencyColor;

        public bool TryGetTransparencyColor(out string value)
        {
            if (_state_TransparencyColor == 0)
            {
                try
                {
                    _value_TransparencyColor = PictureFormatDefinition.TransparencyColor(_element);
                    _state_TransparencyColor = _value_TransparencyColor == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_TransparencyColor = 2;
                }
                catch (Exception)
                {
                    _state_TransparencyColor = 2;
                }
            }

            value = _value_TransparencyColor;
            return _state_TransparencyColor == 1;
        }
        
        public string TransparencyColor
        {
            get
            {
                this.TryGetTransparencyColor(out var result);
                return result;
            }
        }

        private byte _state_TransparentBackground;
        private bool? _value_TransparentBackground;

        public bool TryGetTransparentBackground(out bool? value)
        {
            if (_state_TransparentBackground == 0)
            {
                try
                {
                    _value_TransparentBackground = PictureFormatDefinition.TransparentBackground(_element);
                    _state_TransparentBackground = _value_TransparentBackground == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_TransparentBackground = 2;
                }
                catch (Exception)
                {
                    _state_TransparentBackground = 2;
                }
            }

            value = _value_TransparentBackground;
            return _state_TransparentBackground == 1;
        }
        
        public bool? TransparentBackground
        {
            get
            {
                this.TryGetTransparentBackground(out var result);
                return result;
            }
        }

        private byte _state_Crop;
        private Microsoft.Office.Core.Crop _value_Crop;

        public bool TryGetCrop(out Microsoft.Office.Core.Crop value)
        {
            if (_state_Crop == 0)
            {
                try
                {
                    _value_Crop = PictureFormatDefinition.Crop(_element);
                    _state_Crop = _value_Crop == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Crop = 2;
                }
                catch (Exception)
                {
                    _state_Crop = 2;
                }
            }

            value = _value_Crop;
            return _state_Crop == 1;
        }
        
        private bool _cacheBuilt_Crop;
        private CachedCrop _cache_Crop;

        public ICachedCrop Crop
        {
            get
            {
                if (!_cacheBuilt_Crop)
                {
                    _cacheBuilt_Crop = true;

                    if (this.TryGetCrop(out var element) && element != null)
                    {
                        _cache_Crop = new CachedCrop(element);
                    }
                }

                return _cache_Crop;
            }
        }
    }
}
