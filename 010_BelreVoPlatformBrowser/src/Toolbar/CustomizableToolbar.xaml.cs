/*
 * Hosts a list of toolbar components in its panel and exposes each one by ID through an
 * IFunctionSupport wrapper, which reflects over the component for callable functions. The
 * constructor builds the ID map first. It then adds each component that is a UIElement to the
 * panel and records each one that is IDisposable; Dispose disposes those recorded components.
 * SetFocusOnIdentifierWidget looks up the single IdWidgetControl among the panel's children.
 */
using BelreVo.Interop.Browser;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Browser.Toolbar
{
    /// <summary>
    /// Interaction logic for CustomizableToolbar.xaml
    /// </summary>
    public partial class CustomizableToolbar : UserControl, IDisposable
    {
        private readonly Dictionary<string, IFunctionSupport> functionSupportMap;
        private readonly BrowserWindow browser;
        /// <summary>
        /// Holds only the components that implement IDisposable; they are disposed by
        /// Dispose(true).
        /// </summary>
        private List<IDisposable> componentsToDispose = new List<IDisposable>();

        public CustomizableToolbar(List<IToolbarComponent> toolbarComponents, BrowserWindow browser)
        {
            this.browser = browser;
            InitializeComponent();

            // Every component gets a function-support entry, whether or not it is visual. A later
            // component with the same ID replaces an earlier one, and a null ID throws
            // ArgumentNullException.
            functionSupportMap = BuildFunctionSupportMap(toolbarComponents);
            foreach (var toolbarComponent in toolbarComponents)
            {
                // Components that are not UIElements are never shown in the panel, so
                // GetToolbarComponent cannot find them.
                var element = toolbarComponent as UIElement;
                if (element != null)
                {
                    panel.Children.Add(element);
                }

                var disposableComponent = toolbarComponent as IDisposable;
                if(disposableComponent != null)
                {
                    componentsToDispose.Add(disposableComponent);
                }
            }
        }

        /// <summary>
        /// An unknown ID becomes an ArgumentException, with the KeyNotFoundException as its inner
        /// exception. A null ID throws ArgumentNullException, which is not caught here.
        /// </summary>
        public IFunctionSupport GetFunctionSupport(string id)
        {
            try
            {
                return functionSupportMap[id];
            }
            catch (KeyNotFoundException e)
            {
                throw new ArgumentException("Unknown function support ID: " + id, e);
            }
        }
        /// <summary>
        /// Finding no ID widget, or more than one, is logged instead of thrown.
        /// </summary>
        public void SetFocusOnIdentifierWidget()
        {
            try
            {
                GetToolbarComponent<IdWidgetControl>().FocusWidget();
            }
            catch (Exception ex)
            {
                Log.Error("Error when setting focus on ID widget.", ex);
            }
        }
        private Dictionary<string, IFunctionSupport> BuildFunctionSupportMap(List<IToolbarComponent> toolbarComponents)
        {
            var functionSupportMap = new Dictionary<string, IFunctionSupport>();
            foreach (var toolbarComponent in toolbarComponents)
            {
                // Each wrapper receives the browser, so every successful Execute call is also
                // logged through it.
                functionSupportMap[toolbarComponent.ID] = new FunctionSupportImpl(toolbarComponent, browser);
            }

            return functionSupportMap;
        }

        /// <summary>
        /// Searches only the panel's children. Cast&lt;FrameworkElement&gt; throws
        /// InvalidCastException if a child is a UIElement but not a FrameworkElement.
        /// </summary>
        private T GetToolbarComponent<T>() where T : FrameworkElement
        {
            var elements = panel.Children.Cast<FrameworkElement>().Where(element => element is T);

            if (elements.Count() == 0)
            {
                throw new ApplicationException("Toolbar component cannot be found.");
            }

            if (elements.Count() > 1)
            {
                throw new ApplicationException("More than one matching toolbar component was found.");
            }

            return (T)elements.First();
        }

        public void Dispose()
        {
            Dispose(true);
        }

        /// <summary>
        /// With disposing false nothing is released, and this class declares no finalizer.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                foreach (var disposableComponent in componentsToDispose)
                {
                    disposableComponent.Dispose();
                }
            }
        }
    }
}
