/*
 * Wraps a browser control in an object that exposes it through the AxBrowserMpFunctions interface,
 * so callers depend on that interface rather than on the control type. The nested class holds the
 * control and forwards every property and method one-to-one to it. It adds no logic beyond the
 * null check in its constructor.
 */
using BelreVo.Interop.BrowserMp;
using BelreVo.Interop.BrowserMp.Ax;
using System;

namespace BelreVo.Platform.Browser
{
    public class AxBrowserMpFunctionsFactory
    {
        /// <summary>
        /// Returns a new wrapper on each call, and a null browser makes the constructor throw
        /// ArgumentNullException.
        /// </summary>
        public static AxBrowserMpFunctions Create(AxBrowserMp browser)
        {
            return new AxBrowserMpDelegate(browser);
        }

        // Delegation is nicer than inheritance, but it has the regrettable side effect of
        // making unit testing painful.
        class AxBrowserMpDelegate : AxBrowserMpFunctions
        {
            /// <summary>
            /// Set once in the constructor and non-null from then on, so the members forward
            /// without checking it again.
            /// </summary>
            private readonly AxBrowserMp AxBrowserMp;

            public AxBrowserMpDelegate(AxBrowserMp browser)
            {
                if (browser == null)
                {
                    throw new ArgumentNullException("AxBrowserMpDelegate constructor was passed a null AxBrowserMp.");
                }

                this.AxBrowserMp = browser;
            }

            #region AxBrowserMp Implementation

            /// <summary>
            /// Navigation state is read from the control on each access and is not cached here.
            /// </summary>
            public bool CanGoBack
            {
                get
                {
                    return this.AxBrowserMp.CanGoBack;
                }
            }

            public bool CanGoForward
            {
                get
                {
                    return this.AxBrowserMp.CanGoForward;
                }
            }

            /// <summary>
            /// Both the getter and the setter pass through, so the control is the only store for
            /// this flag.
            /// </summary>
            public bool EnableFindFeature
            {
                get
                {
                    return this.AxBrowserMp.EnableFindFeature;
                }
                set
                {
                    this.AxBrowserMp.EnableFindFeature = value;
                }
            }

            /// <summary>
            /// Zoom is forwarded unchanged, and any range limits are left to the control.
            /// </summary>
            public double ZoomLevel
            {
                get
                {
                    return this.AxBrowserMp.ZoomLevel;
                }
                set
                {
                    this.AxBrowserMp.ZoomLevel = value;
                }
            }

            /// <summary>
            /// Width and height reflect the control's values at the moment of each read.
            /// </summary>
            public int WindowWidth
            {
                get
                {
                    return this.AxBrowserMp.WindowWidth;
                }
            }

            public int WindowHeight
            {
                get
                {
                    return this.AxBrowserMp.WindowHeight;
                }
            }

            /// <summary>
            /// Clipboard and edit commands are forwarded as they are, and nothing is returned to
            /// the caller.
            /// </summary>
            public void Copy()
            {
                this.AxBrowserMp.Copy();
            }

            public void Cut()
            {
                this.AxBrowserMp.Cut();
            }

            public void Delete()
            {
                this.AxBrowserMp.Delete();
            }

            /// <summary>
            /// Each flag is passed straight through, and the wrapper keeps no record of whether
            /// whitelisting or the script API is disabled.
            /// </summary>
            public void DisableDomainWhitelisting(bool disableWhitelisting)
            {
                this.AxBrowserMp.DisableDomainWhitelisting(disableWhitelisting);
            }

            public void DisableSecureWhitelisting(bool disableWhitelisting)
            {
                this.AxBrowserMp.DisableSecureWhitelisting(disableWhitelisting);
            }

            public void DisableJavascriptApi(bool disableJavascriptApi)
            {
                this.AxBrowserMp.DisableJavascriptApi(disableJavascriptApi);
            }

            public void SetWindowPosToZero()
            {
                this.AxBrowserMp.SetWindowPosToZero();
            }

            /// <summary>
            /// Width and height go to the control without any validation.
            /// </summary>
            public void SetSize(int width, int height)
            {
                this.AxBrowserMp.SetSize(width, height);
            }

            /// <summary>
            /// Hands the script text to the control to run, and no value comes back.
            /// </summary>
            public void Execute(string javaScript)
            {
                this.AxBrowserMp.Execute(javaScript);
            }

            public void ForceGarbageCollection()
            {
                this.AxBrowserMp.ForceGarbageCollection();
            }

            public void GoBack()
            {
                this.AxBrowserMp.GoBack();
            }

            public void GoForward()
            {
                this.AxBrowserMp.GoForward();
            }

            public void LaunchInspector()
            {
                this.AxBrowserMp.LaunchInspector();
            }

            /// <summary>
            /// Loads markup directly rather than from a URL, and the target is passed on without
            /// being interpreted here.
            /// </summary>
            public void LoadSourceString(string sourceString, string target)
            {
                this.AxBrowserMp.LoadSourceString(sourceString, target);
            }

            public void LoadUrl(string url)
            {
                this.AxBrowserMp.LoadUrl(url);
            }

            /// <summary>
            /// Overload that also forwards the post data and extra headers exactly as given.
            /// </summary>
            public void LoadUrl(string url, string postData, string headers)
            {
                this.AxBrowserMp.LoadUrl(url, postData, headers);
            }

            public void Paste()
            {
                this.AxBrowserMp.Paste();
            }

            public void Print()
            {
                this.AxBrowserMp.Print();
            }

            public void Redo()
            {
                this.AxBrowserMp.Redo();
            }

            /// <summary>
            /// Registration calls relay the name and namespace pair to the control unchanged, and
            /// for properties the access type is passed along as well.
            /// </summary>
            public void RegisterEvent(string eventName, string namespaceName)
            {
                this.AxBrowserMp.RegisterEvent(eventName, namespaceName);
            }

            public void RegisterFunction(string functionName, string namespaceName)
            {
                this.AxBrowserMp.RegisterFunction(functionName, namespaceName);
            }

            public void RegisterProperty(string propertyName, string namespaceName, PropertyAccessType propertyAccessType)
            {
                this.AxBrowserMp.RegisterProperty(propertyName, namespaceName, propertyAccessType);
            }

            /// <summary>
            /// Reload and ForceReload map to separate control calls, and the wrapper does not merge
            /// them.
            /// </summary>
            public void Reload()
            {
                this.AxBrowserMp.Reload();
            }

            public void ForceReload()
            {
                this.AxBrowserMp.ForceReload();
            }

            public void SelectAll()
            {
                this.AxBrowserMp.SelectAll();
            }

            /// <summary>
            /// The authentication arguments go through as an untyped Array, so their shape is
            /// whatever the control expects for the given type.
            /// </summary>
            public void SetAuthentication(AuthType authType, Array authArgs)
            {
                this.AxBrowserMp.SetAuthentication(authType, authArgs);
            }

            public void ShowFindDialog()
            {
                this.AxBrowserMp.ShowFindDialog();
            }

            public void StartDownload(string url)
            {
                this.AxBrowserMp.StartDownload(url);
            }

            public void StopLoad()
            {
                this.AxBrowserMp.StopLoad();
            }

            public void Undo()
            {
                this.AxBrowserMp.Undo();
            }

            public void ViewSource()
            {
                this.AxBrowserMp.ViewSource();
            }

            /// <summary>
            /// The focus flag is passed through as given.
            /// </summary>
            public void SetFocus(bool setFocus)
            {
                this.AxBrowserMp.SetFocus(setFocus);
            }

            /// <summary>
            /// Public variants of function and event registration, relayed in the same way as the
            /// plain ones.
            /// </summary>
            public void RegisterPublicFunction(string functionName, string namespaceName)
            {
                this.AxBrowserMp.RegisterPublicFunction(functionName, namespaceName);
            }

            public void RegisterPublicEvent(string eventName, string namespaceName)
            {
                this.AxBrowserMp.RegisterPublicEvent(eventName, namespaceName);
            }

            #endregion

        }
    }
}
