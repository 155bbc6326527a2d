/*
 * Base WPF control for the reference flyouts. It declares dependency properties for the reference
 * name, value and description, the custom display and output lists, the command, the header, the
 * lookup arguments and the value-input mode. On load it calls SetDataContext, which a derived
 * class overrides to build its view model. It then calls SetValueInputMethod, which shows the text
 * field, typeahead or display combo box and falls back to the text field when the chosen editor
 * can't be set up. In typeahead mode the widget is hosted in a panel named TypeaheadHost, and
 * GetTypeaheadControl later reads it back.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.Platform.Presentation;
using BelreVo.Platform.Presentation.Typeahead;
using SyneTia;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;

namespace BelreVo.Utilities.Office.ReferenceManagerFlyout
{
    public class ReferenceControlBase : UserControl
    {
        #region Declarations

        /// <summary>
        /// Taken from ReferenceManager.GetSingleton() each time a control is constructed, before
        /// any constructor body runs.
        /// </summary>
        protected readonly IReferenceManagerWrapper ReferenceManagerWrapperInstance = ReferenceManager.GetSingleton();

        /// <summary>
        /// Stays null in this class, and SetValueInputMethod returns immediately while it is null.
        /// A derived class must assign it in SetDataContext for the base load path to choose an
        /// editor.
        /// </summary>
        protected ReferenceControlViewModelBase ControlViewModel { get; set; } = null;

        /// <summary>
        /// The text properties default to an empty string, not null.
        /// </summary>
        public static readonly DependencyProperty ReferenceNameProperty = DependencyProperty.Register("ReferenceName", typeof(string), typeof(ReferenceControlBase), new PropertyMetadata(string.Empty));
        public static readonly DependencyProperty ReferenceValueProperty = DependencyProperty.Register("ReferenceValue", typeof(string), typeof(ReferenceControlBase), new PropertyMetadata(string.Empty));
        public static readonly DependencyProperty ReferenceDescriptionProperty = DependencyProperty.Register("ReferenceDescription", typeof(string), typeof(ReferenceControlBase), new PropertyMetadata(string.Empty));

        /// <summary>
        /// The collection, command, header and lookup properties default to null;
        /// ReferenceValueInputType defaults to RawText.
        /// </summary>
        public static readonly DependencyProperty CustomDisplaysProperty = DependencyProperty.Register("CustomDisplays", typeof(ObservableCollection<string>), typeof(ReferenceControlBase), new PropertyMetadata(null));
        public static readonly DependencyProperty CustomOutputsProperty = DependencyProperty.Register("CustomOutputs", typeof(ObservableCollection<string>), typeof(ReferenceControlBase), new PropertyMetadata(null));
        public static readonly DependencyProperty CustomCommandProperty = DependencyProperty.Register("CustomCommand", typeof(ICommand), typeof(ReferenceControlBase), new PropertyMetadata(null));
        public static readonly DependencyProperty HeaderContentProperty = DependencyProperty.Register("HeaderContent", typeof(object), typeof(ReferenceControlBase), new PropertyMetadata(null));
        public static readonly DependencyProperty ReferenceValueInputTypeProperty = DependencyProperty.Register("ReferenceValueInputType", typeof(ReferenceValueInputTypes), typeof(ReferenceControlBase), new PropertyMetadata(ReferenceValueInputTypes.RawText));
        public static readonly DependencyProperty IdLookupTypeArgsProperty = DependencyProperty.Register("IdLookupTypeArgs", typeof(string), typeof(ReferenceControlBase), new PropertyMetadata(null));
        public static readonly DependencyProperty IdLookupArgsProperty = DependencyProperty.Register("IdLookupArgs", typeof(Dictionary<string, string>), typeof(ReferenceControlBase), new PropertyMetadata(null));

        public virtual string ReferenceName
        {
            get => (string) GetValue(ReferenceNameProperty);
            // The null check applies only to this CLR setter. XAML bindings and direct SetValue
            // calls write the dependency property without it, so the getter can still return null.
            set
            {
                if (value != null)
                {
                    SetValue(ReferenceNameProperty, value);
                }
            }
        }

        public virtual string ReferenceValue
        {
            get => (string) GetValue(ReferenceValueProperty);
            set
            {
                if (value != null)
                {
                    SetValue(ReferenceValueProperty, value);
                }
            }
        }

        public virtual string ReferenceDescription
        {
            get => (string)GetValue(ReferenceDescriptionProperty);
            set
            {
                if (value != null)
                {
                    SetValue(ReferenceDescriptionProperty, value);
                }
            }
        }

        public virtual ObservableCollection<string> CustomDisplays
        {
            get => (ObservableCollection<string>)GetValue(CustomDisplaysProperty);
            set
            {
                if (value != null)
                {
                    SetValue(CustomDisplaysProperty, value);
                }
            }
        }

        public virtual ObservableCollection<string> CustomOutputs
        {
            get => (ObservableCollection<string>) GetValue(CustomOutputsProperty);
            set
            {
                if (value != null)
                    SetValue(CustomOutputsProperty, value);
            }
        }

        public virtual ICommand CustomCommand
        {
            get => (ICommand) GetValue(CustomCommandProperty);
            set
            {
                if (value != null)
                    SetValue(CustomCommandProperty, value);
            }
        }

        /// <summary>
        /// Unlike the properties above, this setter and the ones below pass null through.
        /// </summary>
        public virtual object HeaderContent
        {
            get => GetValue(HeaderContentProperty);
            set => SetValue(HeaderContentProperty, value);
        }

        public ReferenceValueInputTypes ReferenceValueInputType
        {
            get => (ReferenceValueInputTypes) GetValue(ReferenceValueInputTypeProperty);
            set => SetValue(ReferenceValueInputTypeProperty, value);
        }

        public string IdLookupTypeArgs
        {
            get => (string) GetValue(IdLookupTypeArgsProperty);
            set => SetValue(IdLookupTypeArgsProperty, value);
        }

        public Dictionary<string, string> IdLookupArgs
        {
            get => (Dictionary<string, string>) GetValue(IdLookupArgsProperty);
            set => SetValue(IdLookupArgsProperty, value);
        }

        #endregion Declarations

        #region Methods

        public ReferenceControlBase()
        {
        }

        /// <summary>
        /// SetDataContext runs first so that an override can create the view model before
        /// ControlViewModel is read and passed on.
        /// </summary>
        protected virtual void OnLoaded(object sender, RoutedEventArgs routedEventArgs)
        {
            SetDataContext();
            SetValueInputMethod(ControlViewModel);
        }

        protected virtual void SetDataContext()
        {}

        /// <summary>
        /// Sets the value input method when the ReferenceCreatorControl tries to load.
        /// </summary>
        protected void SetValueInputMethod(ReferenceControlViewModelBase controlViewModel)
        {
            if (controlViewModel == null)
            {
                return;
            }
            // Each branch turns exactly one visibility flag on and leaves the others as they are.
            // Any input type not listed falls back to the text field.
            switch (ReferenceValueInputType)
            {
                case ReferenceValueInputTypes.RawText:
                    controlViewModel.IsTextfieldVisible = true;
                    break;
                case ReferenceValueInputTypes.Typeahead:
                    // If the widget can't be built or hosted, the raw text field is shown instead.
                    if (TryInitializeTypeahead())
                    {
                        controlViewModel.IsTypeaheadVisible = true;
                    }
                    else
                    {
                        controlViewModel.IsTextfieldVisible = true;
                    }
                    break;
                case ReferenceValueInputTypes.List:
                    // List mode needs at least one display entry and a ComboBox named
                    // CustomDisplaysComboBox. Setting index 0 preselects the first entry. If
                    // either is missing, the text field is used instead.
                    if (CustomDisplays != null && CustomDisplays.Count > 0)
                    {
                        var customDisplaysComboBox = FindName("CustomDisplaysComboBox") as ComboBox;;
                        if (customDisplaysComboBox != null)
                        {
                            customDisplaysComboBox.SelectedIndex = 0;
                            controlViewModel.IsCustomDisplaysVisible = true;
                        }
                        else
                        {
                            controlViewModel.IsTextfieldVisible = true;
                        }
                    }
                    else
                    {
                        controlViewModel.IsTextfieldVisible = true;
                    }
                    break;
                default:
                    controlViewModel.IsTextfieldVisible = true;
                    break;
            }
        }

        private bool TryInitializeTypeahead()
        {
            // A new MinimalTypeaheadControl is constructed on every call.
            var typeahead = CreateTypeaheadControl();
            // Fails when construction threw before a widget was assigned, or when the widget does
            // not report itself as initialized.
            if (typeahead.TypeaheadControl == null || typeahead.TypeaheadControl.IsInitialized == false)
            {
                return false;
            }

            var typeaheadHost = FindName("TypeaheadHost") as Panel;
            if (typeaheadHost == null)
            {
                return false;
            }
            // If the host already holds exactly one child, that child is kept and the newly built
            // widget goes unused. For example, on the first call the host is empty, so the widget
            // is added; on the next call the count is 1, so the method returns true at once. With
            // zero children, or more than one, the new widget is configured and appended.
            if (typeahead.TypeaheadControl.IsInitialized && typeaheadHost.Children.Count == 1)
            {
                return true;
            }
            SetTypes(typeahead);
            typeaheadHost.Children.Add(typeahead.TypeaheadControl);
            return true;
        }

        private void SetTypes(MinimalTypeaheadControl typeahead)
        {
            if (typeahead == null)
            {
                return;
            }
            // An explicit IdLookupArgs takes precedence, and IdLookupTypeArgs is then ignored.
            // Otherwise a three-entry default map is built whose TYPES value is IdLookupTypeArgs,
            // which may be null.
            Dictionary<string, string> idLookupArgs = IdLookupArgs;
            if (idLookupArgs == null)
            {
                idLookupArgs = new Dictionary<string, string>();
                idLookupArgs["IDENT_RESOLUTION"] = "TICKER_REGION";
                idLookupArgs["USE_COMPOSITE"] = "TRUE";
                idLookupArgs["TYPES"] = IdLookupTypeArgs;
            }
            typeahead.TypeaheadControl.SetArgs(idLookupArgs);
        }

        private MinimalTypeaheadControl CreateTypeaheadControl()
        {
            return new MinimalTypeaheadControl();
        }

        /// <summary>
        /// Return an instance of IDWidgetWPF.
        /// </summary>
        protected IDWidgetWPFControl GetTypeaheadControl()
        {
            // Reads back the widget that TryInitializeTypeahead added. Returns null when the host
            // panel is missing or empty, or when its first child is not an IDWidgetWPFControl.
            var typeaheadHost = FindName("TypeaheadHost") as Panel;
            if (typeaheadHost != null && typeaheadHost.Children.Count != 0)
            {
                // ReSharper disable once SuspiciousTypeConversion.Global
                return typeaheadHost.Children[0] as IDWidgetWPFControl;
            }
            return null;
        }

        /// <summary>
        /// Marks the opened event as handled.
        /// </summary>
        /// <param name="sender">The Sender object.</param>
        /// <param name="e">The EventArgs object.</param>
        protected virtual void ReferenceControl_OnOpened(object sender, RoutedEventArgs e)
        {
            // A handled routed event is not delivered to handlers on ancestor elements, unless
            // those handlers registered to receive handled events.
            e.Handled = true;
        }

        /// <summary>
        /// Marks the closed event as handled.
        /// </summary>
        /// <param name="sender">The Sender object.</param>
        /// <param name="e">The EventArgs object.</param>
        protected virtual void ReferenceControl_OnClosed(object sender, RoutedEventArgs e)
        {
            e.Handled = true;
        }
        #endregion Methods
        
    }
}
