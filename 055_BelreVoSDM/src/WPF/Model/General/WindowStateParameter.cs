/*
 * Records a window's position, size and state, stores them as an XML string in a registry value,
 * and applies them to a window later. The static SaveToRegistry takes a snapshot of the window and
 * writes it, logging any exception as an error. RestoreFromRegistry reads and deserializes the
 * value, then applies it only when the saved box passes IsBoxVisible, so an empty value or a box
 * that fails that check leaves the window unchanged. Exceptions while restoring are logged as
 * warnings and not rethrown.
 */
using System;
using System.Windows;
using BelreVo.SDM.WPF.Model.Interface;
using EvtaTra.Utilities;
using DMUtilities;
using Microsoft.Win32;

namespace BelreVo.SDM.WPF.Model.General
{
    [Serializable]
    public class WindowStateParameter
    {
        /// <summary>
        /// The parameterless constructor is needed for XML deserialization; it starts with an empty
        /// box.
        /// </summary>
        public WindowStateParameter()
        {
            BoundingBox = new Rect();
        }

        public WindowStateParameter(IWindowAbstraction window)
        {
            // This is System.Windows.Rect, built from the window's left, top, width and height.
            BoundingBox = new Rect(window.Left, window.Top, window.Width, window.Height);
            State = window.WindowState;
        }

        public Rect BoundingBox { get; set; }

        public WindowState State { get; set; }

        public void SaveToRegistry(string keyName, string valueName)
        {
            try
            {
                Registry.SetValue(keyName, valueName, XmlHelper.ToXmlString(this));
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to save window state to registry", e);
            }
        }

        public void RestoreWindowState(IWindowAbstraction window)
        {
            window.Left = BoundingBox.Left;
            window.Top = BoundingBox.Top;
            window.Width = BoundingBox.Width;
            window.Height = BoundingBox.Height;
            // The window state is set after the bounds.
            window.WindowState = State;
        }

        private static WindowStateParameter LoadFromRegistry(string keyName, string valueName)
        {
            // A value name that does not exist returns the "" default, which the check below
            // treats as nothing saved.
            var xml = Registry.GetValue(keyName, valueName, "").ToString();
            if (string.IsNullOrWhiteSpace(xml))
            {
                Logger.LogDebug("No valid registry value for window state was found.");
                return null;
            }
            return XmlHelper.LoadFromXml<WindowStateParameter>(xml);
        }

        public static void SaveToRegistry(string keyName, string valueName, IWindowAbstraction window)
        {
            var state = new WindowStateParameter(window);
            state.SaveToRegistry(keyName, valueName);
        }

        public static void RestoreFromRegistry(string key, string value, IWindowAbstraction window)
        {
            try
            {
                var loaded = LoadFromRegistry(key, value);
                if (loaded == null)
                {
                    return;
                }

                // A saved box that fails IsBoxVisible is skipped and the window keeps its current
                // placement.
                if (loaded.BoundingBox.IsBoxVisible())
                {
                    loaded.RestoreWindowState(window);
                }
            }
            catch (Exception e)
            {
                Logger.LogWarning("Failed to restore from registry.", e);
            }
        }
    }
}
