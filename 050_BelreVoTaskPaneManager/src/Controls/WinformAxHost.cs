/*
 * Provides a COM-visible Windows Forms control that an Office task pane creates and that hosts WPF
 * content through an ElementHost. It also provides a static register that maps random integer ids
 * to live hosts. Each host registers itself when constructed, so code holding only the pane's
 * content control can read the id and fetch the host. Attach and detach swap the WPF child and
 * keep Globals.HostingUserControl pointing at the host in use. DeRegister disposes the host and
 * drops its id.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Forms.Integration;
using BelreVo.Interop.TaskPaneManager;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Manager.Controls
{
    public static class WinformAxHostRegister
    {
        #region private fields

        private const int MaxHosts = int.MaxValue;
        /// <summary>
        /// Created on the first Register call; until then every lookup returns null.
        /// </summary>
        private static IDictionary<int, WinformAxHost> _hosts;

        #endregion

        internal static void Register(WinformAxHost host, out int identifier)
        {
            if (_hosts == null)
            {
                _hosts = new Dictionary<int, WinformAxHost>();
            }

            // Seeded from the clock's millisecond, a value from 0 to 999. Any id already taken is
            // drawn again until an unused one appears.
            var rng = new Random(DateTime.Now.Millisecond);

            int id;
            do
            {
                // Next(int.MaxValue) gives a value from 0 through int.MaxValue - 1.
                id = rng.Next(MaxHosts);
            }
            while (_hosts.ContainsKey(id));

            _hosts.Add(id, host);
            identifier = id;
        }

        internal static void DeRegister(int id)
        {
            // Unknown ids do nothing. A known host is disposed before its entry is removed.
            var host = GetHost(id);
            if (host != null)
            {
                host.Dispose();
            }


            if (_hosts != null && _hosts.ContainsKey(id))
            {
                _hosts.Remove(id);
            }
        }

        public static WinformAxHost GetHost(int id)
        {
            if (_hosts == null || !_hosts.ContainsKey(id))
            {
                return null;
            }

            return _hosts[id];
        }
    }

    [ComVisible(true)]
    [ProgId("BelreVo.TaskPaneManagerWinformAxHost.1")]
    [Guid("1DF79969-B5D1-4BA6-BE20-0317A8E7B8FE")]
    [ClassInterface(ClassInterfaceType.None)]
    public class WinformAxHost : UserControl, IWinformAxHost
    {
        private readonly int _id;
        private IContainer _components;
        private ElementHost _elementHostForWPF;

        public int GetID()
        {
            return _id;
        }

        public WinformAxHost()
        {
            // Registers before building its controls, so GetID is valid as soon as the constructor
            // ends.
            WinformAxHostRegister.Register(this, out _id);
            InitializeComponent();
        }

        internal void AttachHostContent(UIElement wpfUserControl)
        {
            _elementHostForWPF.Child = wpfUserControl;
            ActiveControl =  _elementHostForWPF;
            // Marks this host as the one currently holding content; DetachHostContent resets it to
            // null.
            Globals.HostingUserControl = this;
        }


        internal void DetachHostContent()
        {
            try
            {
                Globals.HostingUserControl = null;
                if (_elementHostForWPF.Child is FrameworkElement childFrameworkElement)
                {
                    // Builds a delegate to the ElementHost's own handler of this name, so the
                    // child's SizeChanged subscription is removed before the child is cleared.
                    var childFrameworkElementScaleChangeDelegate =
                        (SizeChangedEventHandler) Delegate.CreateDelegate(typeof(SizeChangedEventHandler),
                            _elementHostForWPF, "childFrameworkElement_SizeChanged");
                    childFrameworkElement.SizeChanged -= childFrameworkElementScaleChangeDelegate;                    
                }

                _elementHostForWPF.Child = null;
            }
            catch (COMException)
            {
            }
            catch (NullReferenceException)
            {
            }
            finally
            {
                // Focus is cleared even if detaching failed; COM and null-reference errors are
                // swallowed.
                ActiveControl = null;
            }
        }

        private void InitializeComponent()
        {
            _elementHostForWPF = new ElementHost();
            SuspendLayout();
            //
            // elementHostForWPF
            //
            _elementHostForWPF.AutoSize = true;
            _elementHostForWPF.Dock = DockStyle.Fill;
            _elementHostForWPF.Location = new System.Drawing.Point(0, 0);
            _elementHostForWPF.Name = "elementHostForWPF";
            _elementHostForWPF.Size = new System.Drawing.Size(277, 255);
            _elementHostForWPF.TabIndex = 3;
            _elementHostForWPF.Text = "elementHost1";
            _elementHostForWPF.Child = null;
            // 
            // WinformHost
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(277, 255);
            Controls.Add(_elementHostForWPF);
            Name = "WinformAxHost";
            ResumeLayout(false);
            PerformLayout();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                _components?.Dispose();

                if (_elementHostForWPF != null)
                {
                    // Hides the element host before disposing it.
                    _elementHostForWPF.Visible = false;
                    _elementHostForWPF.Dispose();
                    _elementHostForWPF = null;
                }
            }

            base.Dispose(disposing);
        }
    }
}
