/*
 * Adds the dock side, the last docked side and the docked width to the floating settings, and
 * loads saved instances from the application registry store. FetchExisting reads with the same
 * Size and Point converters that Persist writes with. It returns null when nothing is stored or
 * the read fails, and then a caller can build defaults with the constructor.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Popout.Model
{
    [Serializable]
    public class DockingSettings : FloatingControlSettings
    {
        public const int DefaultWidth = 320;
        public const int DefaultHeight = 600;


        private DockPosition _dockPos;
        private DockPosition _positionWhenLastDocked;
        private int _dockedWidth;

        public DockPosition DockPos
        {
            get { return _dockPos; }
            set
            {
                if (_dockPos == value)
                    return;

                _dockPos = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Falls back to the unscaled 320 if scaling throws; at 120 DPI it gives 320 × 1.25 = 400.
        /// </summary>
        public static int DpiAdjustedDefaultWidth
        {
            get
            {
                try
                {
                    return DpiAdjustedValue(DefaultWidth);
                }
                catch (Exception exception)
                {
                    TPLogger.Error(exception);
                    return DefaultWidth;
                }
            }
        }

        public DockPosition PositionWhenLastDocked
        {
            get { return _positionWhenLastDocked; }
            set
            {
                if (_positionWhenLastDocked == value)
                    return;

                _positionWhenLastDocked = value;
                OnPropertyChanged();
            }
        }
        public int DockedWidth
        {
            get { return _dockedWidth; }
            set
            {
                if (_dockedWidth == value)
                    return;

                _dockedWidth = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Returns null rather than throwing when no value is stored or the read fails, and logs
        /// any failure.
        /// </summary>
        public static DockingSettings FetchExisting(string keyName)
        {
            DockingSettings settings = null;
            try
            {
                var obj = Globals.ApplicationSpecificRegistry.ReadObject<DockingSettings>(keyName, new SizeConverter(), new PointConverter());
                if (obj != null)
                {
                    settings = (DockingSettings)obj;
                    // KeyName is excluded from JSON, so it is restored from the argument; Persist
                    // then writes back under the same key.
                    settings.KeyName = keyName;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }

            return settings;
        }

        public DockingSettings(string registryKeyName)
        {
            // Fields are assigned directly instead of through the setters, so building defaults
            // triggers no registry write.
            AutoPersist = false;
            _keyName = registryKeyName;
            _dockPos = DockPosition.DockRight;
            _dockedWidth = DpiAdjustedDefaultWidth;
            // Only the width is DPI-scaled; at 144 DPI the default float size is 480 × 600.
            _floatSize = new Size(DpiAdjustedDefaultWidth, DefaultHeight);
            _positionWhenLastDocked = DockPosition.DockRight;
        }
    }
}
