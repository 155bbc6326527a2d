/*
 * Window base class that exposes bindable commands run when the window is activated or
 * deactivated. Each override lets the base Window raise its event first. It then executes the
 * command with a null parameter if one is set, and logs any exception from the command so it does
 * not escape the activation handling.
 */
using System;
using System.Windows;
using System.Windows.Input;
using EvtaTra.Utilities;

namespace BelreVo.SDM.WPF.Controls
{
    public class SdmWindowBase : Window
    {
        // Using a DependencyProperty as the backing store for DeactivatedCommand.This enables animation, styling, binding, etc...
        public static readonly DependencyProperty DeactivatedCommandProperty =
            DependencyProperty.Register("DeactivatedCommand", typeof(ICommand), typeof(SdmWindowBase), new PropertyMetadata(null));

        // Using a DependencyProperty as the backing store for ActivatedCommand.This enables animation, styling, binding, etc...
        public static readonly DependencyProperty ActivatedCommandProperty =
            DependencyProperty.Register("ActivatedCommand", typeof(ICommand), typeof(SdmWindowBase), new PropertyMetadata(null));

        public ICommand DeactivatedCommand
	    {
		    get
		    {
		        return (ICommand)GetValue(DeactivatedCommandProperty);
            }
		    set
		    {
		        SetValue(DeactivatedCommandProperty, value);
		    }
	    }

        public ICommand ActivatedCommand
        {
            get
            {
                return (ICommand)GetValue(ActivatedCommandProperty);
            }
            set
            {
                SetValue(ActivatedCommandProperty, value);
            }
        }

        protected override void OnDeactivated(EventArgs e)
        {
            // The base call comes first, so Deactivated listeners are notified before the command
            // runs.
            base.OnDeactivated(e);
            try
            {
                // The command gets null as its parameter; a null command property simply skips the
                // call.
                DeactivatedCommand?.Execute(null);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        protected override void OnActivated(EventArgs e)
        {
            // Same order as deactivation: the Activated event fires before the bound command
            // executes.
            base.OnActivated(e);
            try
            {
                ActivatedCommand?.Execute(null);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }
    }
}
