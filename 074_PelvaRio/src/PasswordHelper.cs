/*
 * Lets a WPF PasswordBox take part in data binding as a SecureString through attached properties.
 * Setting Attach to true subscribes to the box's PasswordChanged event, which copies
 * SecurePassword into the Password attached property. A binding change to that property is written
 * back into the box as plain text. The private IsUpdating flag keeps a change that started in the
 * box from being written back into it.
 */
using System;
using System.Security;
using System.Windows;
using System.Windows.Controls;

namespace PelvaRio
{
    public static class PasswordHelper
    {
        public static readonly DependencyProperty PasswordProperty =
         DependencyProperty.RegisterAttached("Password", typeof(SecureString), typeof(PasswordHelper),
             new FrameworkPropertyMetadata(new SecureString(), OnPasswordPropertyChanged));

        /// <summary>
        /// WPF runs the Attach callback only when the value actually changes, so setting true
        /// repeatedly does not add the handler twice.
        /// </summary>
        public static readonly DependencyProperty AttachProperty =
         DependencyProperty.RegisterAttached("Attach", typeof(bool), typeof(PasswordHelper), new PropertyMetadata(false, Attach));

        /// <summary>
        /// Per-box flag that is true only while PasswordChanged runs, marking a Password change
        /// that came from the box itself.
        /// </summary>
        private static readonly DependencyProperty IsUpdatingProperty =
           DependencyProperty.RegisterAttached("IsUpdating", typeof(bool), typeof(PasswordHelper));


        public static void SetAttach(DependencyObject dp, bool value)
        {
            dp.SetValue(AttachProperty, value);
        }

        public static bool GetAttach(DependencyObject dp)
        {
            return (bool)dp.GetValue(AttachProperty);
        }

        public static SecureString GetPassword(DependencyObject dp)
        {
            return (SecureString)dp.GetValue(PasswordProperty);
        }

        public static void SetPassword(DependencyObject dp, SecureString value)
        {
            dp.SetValue(PasswordProperty, value);
        }

        private static bool GetIsUpdating(DependencyObject dp)
        {
            return (bool)dp.GetValue(IsUpdatingProperty);
        }

        private static void SetIsUpdating(DependencyObject dp, bool value)
        {
            dp.SetValue(IsUpdatingProperty, value);
        }

        private static void OnPasswordPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            var passwordBox = sender as PasswordBox;
            // The handler is removed during the write below so that setting Password does not
            // raise PasswordChanged and feed the value straight back into PasswordProperty; it is
            // added again afterwards.
            passwordBox.PasswordChanged -= PasswordChanged;

            // For example, typing a character sets IsUpdating, stores SecurePassword and arrives
            // here with the flag true, so the box's text is not overwritten.
            if (!GetIsUpdating(passwordBox))
            {
                passwordBox.Password = ConvertToUnsecureString((SecureString)e.NewValue);

            }
            passwordBox.PasswordChanged += PasswordChanged;
        }

        private static void Attach(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            if (!(sender is PasswordBox passwordBox))
            {
                return;
            }

            // Only handle this event when the property is attached to a PasswordBox
            // and when the Attach attached property has been set to true.
            if ((bool)e.OldValue)
            {
                passwordBox.PasswordChanged -= PasswordChanged;
            }

            if ((bool)e.NewValue)
            {
                passwordBox.PasswordChanged += PasswordChanged;
            }
        }

        private static void PasswordChanged(object sender, RoutedEventArgs e)
        {
            var passwordBox = sender as PasswordBox;

            // Set a flag to indicate that we're updating the password
            SetIsUpdating(passwordBox, true);
            // Push the updated password to the ViewModel
            SetPassword(passwordBox, passwordBox.SecurePassword);
            // Clear the flag
            SetIsUpdating(passwordBox, false);
        }

        public static string ConvertToUnsecureString(SecureString securePassword)
        {
            if (securePassword == null)
                return string.Empty;

            IntPtr unmanagedString = IntPtr.Zero;
            try
            {
                unmanagedString = System.Runtime.InteropServices.Marshal.SecureStringToGlobalAllocUnicode(securePassword);
                return System.Runtime.InteropServices.Marshal.PtrToStringUni(unmanagedString);
            }
            finally
            {
                // Zeroes and frees the unmanaged plain-text copy even when the conversion throws;
                // the returned managed string itself is not cleared.
                System.Runtime.InteropServices.Marshal.ZeroFreeGlobalAllocUnicode(unmanagedString);
            }
        }

        public static SecureString ConvertToSecureString(string password)
        {
            var secureString = new SecureString();
            // A null or empty input gives an empty SecureString.
            if (!string.IsNullOrEmpty(password))
            {
                foreach (var c in password.ToCharArray())
                    secureString.AppendChar(c);
            }
            return secureString;
        }
    }
}
