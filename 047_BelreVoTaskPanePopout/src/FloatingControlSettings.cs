/*
 * Holds a floating panel's location, size and visibility, and writes the object to the application
 * registry store when a tracked property changes. Each setter returns early on an equal value,
 * otherwise stores it and calls OnPropertyChanged, which saves only while AutoPersist is true.
 * Persist switches AutoPersist off for the write and back on afterwards, so after one successful
 * Persist every later change is saved. If the write throws, the flag stays false and changes are
 * not saved until Persist is called again.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using BelreVo.TaskPane.Lib;
using Newtonsoft.Json;
using TPLogger = BelreVo.TaskPane.Lib.TPLogger;

namespace BelreVo.TaskPane.Popout
{
    [Serializable]
    public abstract class FloatingControlSettings
    {
        public const int MinimumWidth = 170;
        public const int MinimumHeight = 120;

        protected Point _floatLocation;
        protected Size _floatSize;
        protected bool _visible;
        protected string _keyName;

        [JsonIgnore] public bool AutoPersist { get; set; }
        [JsonIgnore] public string KeyName { get { return _keyName; } set { _keyName = value; } }
        public Point FloatLocation
        {
            get { return _floatLocation; }
            set
            {
                if (_floatLocation == value)
                    return;

                _floatLocation = value;
                OnPropertyChanged();
            }
        }
        
        public Size FloatSize
        {
            get { return _floatSize; }
            set
            {
                if (_floatSize == value)
                    return;
                _floatSize = value;
                OnPropertyChanged();
            }
        }
        
        /// <summary>
        /// Not written to JSON, so a loaded object starts with the field's default of false.
        /// </summary>
        [JsonIgnore]
        public bool Visible
        {
            get { return _visible; }
            set
            {
                if (_visible == value)
                    return;
                _visible = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Passed to WriteObject with the key name; subclasses may override it.
        /// </summary>
        protected virtual string RegistrySubPath => "";

        protected void OnPropertyChanged()
        {
            if (AutoPersist)
                Persist();
        }
        public void Persist()
        {
            try
            {
                // While the flag is off, any setter reached during the write cannot start a
                // second, nested write.
                AutoPersist = false;
                Globals.ApplicationSpecificRegistry.WriteObject(_keyName, this, RegistrySubPath,
                    new SizeConverter(), new PointConverter());
                AutoPersist = true;
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }
        /// <summary>
        /// Scales a pixel value by the screen DPI, read from a temporary Label's Graphics; for
        /// example 320 at 144 DPI gives 320 × 1.5 = 480, and at 96 DPI it stays 320. The cast
        /// truncates, and any exception is logged and the input returned unchanged.
        /// </summary>
        public static int DpiAdjustedValue(int originalValue)
        {
            try
            {
                float defaultDpi = 96;
                float dpi = defaultDpi;

                using (var label = new Label())
                using (Graphics g = label.CreateGraphics())
                    dpi = g.DpiX;

                return (int)(originalValue * (dpi / defaultDpi));
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
                return originalValue;
            }
        }
    }
}
