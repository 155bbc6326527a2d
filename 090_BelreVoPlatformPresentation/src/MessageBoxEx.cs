/*
 * Shows the native Win32 message box, with an optional owner given as a WPF Window or a raw window
 * handle. Every public Show overload forwards to one of two ShowCore methods, and the Window one
 * turns the window into its handle. The handle one replaces null text with empty strings and
 * validates each enum through MessageBoxArgValidator. It then ORs the values into one flag word
 * with the default-button flag from MessageBoxEnumsConverter and maps the native return code back
 * to a MessageBoxResult. Overloads without a parent pass IntPtr.Zero, meaning no owner.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Interop;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// Provides MessageBox functionality with WPF owners
    /// </summary>
    public static class MessageBoxEx
    {
        #region Show

        /// <summary>
        /// The overloads differ only in which trailing arguments they take. Window ones route
        /// through the Window ShowCore, and IntPtr or ownerless ones through the handle ShowCore,
        /// so all checks happen in one place.
        /// </summary>
        public static MessageBoxResult Show(
            string message)
        {
            return ShowCore(IntPtr.Zero, message);
        }

        public static MessageBoxResult Show(
            string message,
            string caption)
        {
            return ShowCore(IntPtr.Zero, message, caption);
        }

        public static MessageBoxResult Show(
            Window parent,
            string message)
        {
            // A Window parent goes through the Window overload of ShowCore, which resolves its
            // handle.
            return ShowCore(parent, message);
        }

        public static MessageBoxResult Show(
            IntPtr parent,
            string message)
        {
            // A raw handle is passed through unchanged as the owner.
            return ShowCore(parent, message);
        }

        public static MessageBoxResult Show(
            string message,
            string caption,
            MessageBoxButton button)
        {
            return ShowCore(IntPtr.Zero, message, caption, button);
        }

        public static MessageBoxResult Show(
            Window parent,
            string message,
            string caption)
        {
            return ShowCore(parent, message, caption);
        }

        public static MessageBoxResult Show(
            IntPtr parent,
            string message,
            string caption)
        {
            return ShowCore(parent, message, caption);
        }

        public static MessageBoxResult Show(
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image)
        {
            return ShowCore(IntPtr.Zero, message, caption, button, image);
        }

        public static MessageBoxResult Show(
            Window parent,
            string message,
            string caption,
            MessageBoxButton button)
        {
            return ShowCore(parent, message, caption, button);
        }

        public static MessageBoxResult Show(
            IntPtr parent,
            string message,
            string caption,
            MessageBoxButton button)
        {
            return ShowCore(parent, message, caption, button);
        }

        public static MessageBoxResult Show(
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image,
            MessageBoxResult defaultResult)
        {
            // defaultResult selects which button starts as the default; it is not the value
            // returned.
            return ShowCore(IntPtr.Zero, message, caption, button, image, defaultResult);
        }

        public static MessageBoxResult Show(
            Window parent,
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image)
        {
            return ShowCore(parent, message, caption, button, image);
        }

        public static MessageBoxResult Show(
            IntPtr parent,
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image)
        {
            return ShowCore(parent, message, caption, button, image);
        }

        public static MessageBoxResult Show(
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image,
            MessageBoxResult result,
            MessageBoxOptions options)
        {
            // Because these overloads never have a parent, options may carry ServiceNotification
            // or DefaultDesktopOnly here.
            return ShowCore(IntPtr.Zero, message, caption, button, image, result, options);
        }

        /// <summary>
        /// Without this argument, modality defaults to ApplModal; these overloads let the caller
        /// pick another modality.
        /// </summary>
        public static MessageBoxResult Show(
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image,
            MessageBoxResult result,
            MessageBoxOptions options,
            MessageBoxModality modality)
        {
            return ShowCore(IntPtr.Zero, message, caption, button, image, result, options, modality);
        }

        public static MessageBoxResult Show(
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image,
            MessageBoxResult result,
            MessageBoxOptions options,
            MessageBoxModality modality,
            MessageBoxOptionsEx optionsEx)
        {
            return ShowCore(IntPtr.Zero, message, caption, button, image, result, options, modality, optionsEx);
        }

        public static MessageBoxResult Show(
            Window parent,
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image,
            MessageBoxResult result)
        {
            return ShowCore(parent, message, caption, button, image, result);
        }

        public static MessageBoxResult Show(
            IntPtr parent,
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image,
            MessageBoxResult result)
        {
            return ShowCore(parent, message, caption, button, image, result);
        }

        public static MessageBoxResult Show(
            Window parent,
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image,
            MessageBoxResult result,
            MessageBoxOptions options)
        {
            return ShowCore(parent, message, caption, button, image, result, options);
        }

        public static MessageBoxResult Show(
            IntPtr parent,
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image,
            MessageBoxResult result,
            MessageBoxOptions options)
        {
            return ShowCore(parent, message, caption, button, image, result, options);
        }

        public static MessageBoxResult Show(
            Window parent,
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image,
            MessageBoxResult result,
            MessageBoxOptions options,
            MessageBoxModality modality)
        {
            return ShowCore(parent, message, caption, button, image, result, options, modality);
        }

        public static MessageBoxResult Show(
            Window parent,
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image,
            MessageBoxResult result,
            MessageBoxOptions options,
            MessageBoxModality modality,
            MessageBoxOptionsEx optionsEx)
        {
            return ShowCore(parent, message, caption, button, image, result, options, modality, optionsEx);
        }

        public static MessageBoxResult Show(
            IntPtr parent,
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image,
            MessageBoxResult result,
            MessageBoxOptions options,
            MessageBoxModality modality)
        {
            return ShowCore(parent, message, caption, button, image, result, options, modality);
        }

        public static MessageBoxResult Show(
            IntPtr parent,
            string message,
            string caption,
            MessageBoxButton button,
            MessageBoxImage image,
            MessageBoxResult result,
            MessageBoxOptions options,
            MessageBoxModality modality,
            MessageBoxOptionsEx optionsEx)
        {
            return ShowCore(parent, message, caption, button, image, result, options, modality, optionsEx);
        }

        #endregion Show

        /// <summary>
        /// Values a Show overload omits are filled in here and forwarded explicitly, so these
        /// defaults, not the handle overload's, apply on the Window path.
        /// </summary>
        private static MessageBoxResult ShowCore(
            Window parent,
            string message,
            string caption = "",
            MessageBoxButton button = MessageBoxButton.OK,
            MessageBoxImage image = MessageBoxImage.None,
            MessageBoxResult defaultResult = MessageBoxResult.None,
            MessageBoxOptions options = MessageBoxOptions.None,
            MessageBoxModality modality = MessageBoxModality.ApplModal,
            MessageBoxOptionsEx optionsEx = MessageBoxOptionsEx.None)
        {
            // A null window maps to IntPtr.Zero. WindowInteropHelper.Handle is also IntPtr.Zero
            // for a window whose native window hasn't been created yet, so such a window ends up
            // as no owner.
            return ShowCore(
                parent == null ? IntPtr.Zero : new WindowInteropHelper(parent).Handle,
                message,
                caption,
                button,
                image,
                defaultResult,
                options,
                modality,
                optionsEx);
        }

        /// <summary>
        /// All paths end here. It throws on invalid input before showing anything, and the native
        /// modal call blocks until the user closes the box.
        /// </summary>
        private static MessageBoxResult ShowCore(
            IntPtr parentHandle,
            string message,
            string caption = "",
            MessageBoxButton button = MessageBoxButton.OK,
            MessageBoxImage image = MessageBoxImage.None,
            MessageBoxResult defaultResult = MessageBoxResult.None,
            MessageBoxOptions options = MessageBoxOptions.None,
            MessageBoxModality modality = MessageBoxModality.ApplModal,
            MessageBoxOptionsEx optionsEx = MessageBoxOptionsEx.None)
        {
            // A null message or caption is shown as an empty string.
            message = message ?? string.Empty;
            caption = caption ?? string.Empty;

            // Each enum is checked before any flags are combined. An undefined value raises
            // InvalidEnumArgumentException with the parameter name instead of reaching the native
            // call.
            if (!MessageBoxArgValidator.IsValidButton(button))
            {
                throw new InvalidEnumArgumentException(nameof(button), Convert.ToInt32(button), typeof(MessageBoxButton));
            }

            if (!MessageBoxArgValidator.IsValidImage(image))
            {
                throw new InvalidEnumArgumentException(nameof(image), Convert.ToInt32(image), typeof(MessageBoxImage));
            }

            // defaultResult is checked against every WPF result value, not against the chosen
            // button set. A mismatch is tolerated and resolved in DefaultResultToButtonNumber.
            if (!MessageBoxArgValidator.IsValidResult(defaultResult))
            {
                throw new InvalidEnumArgumentException(nameof(defaultResult), Convert.ToInt32(defaultResult), typeof(MessageBoxResult));
            }

            if (!MessageBoxArgValidator.IsValidOption(options))
            {
                throw new InvalidEnumArgumentException(nameof(options), Convert.ToInt32(options), typeof(MessageBoxOptions));
            }

            if (!MessageBoxArgValidator.IsValidOptionsEx(optionsEx))
            {
                throw new InvalidEnumArgumentException(
                    nameof(optionsEx),
                    Convert.ToInt32(optionsEx),
                    typeof(MessageBoxOptionsEx));
            }

            if (!MessageBoxArgValidator.IsValidModality(modality))
            {
                throw new InvalidEnumArgumentException(nameof(modality), Convert.ToInt32(modality), typeof(MessageBoxModality));
            }

            // ServiceNotification and DefaultDesktopOnly can't be combined with an owner. Either
            // bit with a non-zero handle throws, even when the handle came from a Window.
            if (((options & (MessageBoxOptions.ServiceNotification | MessageBoxOptions.DefaultDesktopOnly)) != 0)
                && parentHandle != IntPtr.Zero)
            {
                throw new ArgumentException("Cannot use MessageBoxOptions.ServiceNotification with parent window.", nameof(parentHandle));
            }

            // The enum values are OR-ed as raw bits into one native flag word, together with the
            // default-button flag worked out from defaultResult and the button set.
            var flags = ((int)button) |
                ((int)image) |
                ((int)options) |
                ((int)optionsEx) |
                ((int)modality) |
                MessageBoxEnumsConverter.DefaultResultToButtonNumber(defaultResult, button);

            // The flag word is cast to uint for the native signature, and the returned code is
            // mapped back; codes without a mapping become None.
            return MessageBoxEnumsConverter.NativeResultToMessageBoxResult(
                User32.MessageBox(parentHandle, message, caption, (uint)flags));
        }
    }

    /// <summary>
    /// Validates the arguments passed to the native message box
    /// </summary>
    internal static class MessageBoxArgValidator
    {
        /// <summary>
        /// Builds, once and before any member of the class is used, a mask of every bit used by any
        /// defined member of the two flag enums.
        /// </summary>
        static MessageBoxArgValidator()
        {
            // Enum.GetValues lists each defined member, including a zero-valued one if the enum
            // has one, which adds no bits.
            foreach (MessageBoxOptions options in Enum.GetValues(typeof(MessageBoxOptions)))
            {
                s_validOptionBits |= (int)options;
            }
            foreach (MessageBoxOptionsEx optionsEx in Enum.GetValues(typeof(MessageBoxOptionsEx)))
            {
                s_validOptionsExBits |= (int)optionsEx;
            }
        }

        /// <summary>
        /// Only the four WPF button sets are accepted; any other cast number fails.
        /// </summary>
        public static bool IsValidButton(MessageBoxButton button) =>
            (button == MessageBoxButton.OK) ||
            (button == MessageBoxButton.OKCancel) ||
            (button == MessageBoxButton.YesNo) ||
            (button == MessageBoxButton.YesNoCancel);

        /// <summary>
        /// Every named image is accepted. Several names share native values (Error, Hand and Stop,
        /// for instance), and the comparisons cover all of them.
        /// </summary>
        public static bool IsValidImage(MessageBoxImage image) =>
            (image == MessageBoxImage.Asterisk) ||
            (image == MessageBoxImage.Error) ||
            (image == MessageBoxImage.Exclamation) ||
            (image == MessageBoxImage.Hand) ||
            (image == MessageBoxImage.Information) ||
            (image == MessageBoxImage.None) ||
            (image == MessageBoxImage.Question) ||
            (image == MessageBoxImage.Stop) ||
            (image == MessageBoxImage.Warning);

        public static bool IsValidResult(MessageBoxResult result) =>
            (result == MessageBoxResult.Cancel) ||
            (result == MessageBoxResult.No) ||
            (result == MessageBoxResult.None) ||
            (result == MessageBoxResult.OK) ||
            (result == MessageBoxResult.Yes);

        /// <summary>
        /// A value is valid when no bit lies outside the mask: if the defined members cover bits
        /// 0x1 and 0x4, then 0x5 passes and 0x2 fails. Combinations of defined flags pass, so the
        /// value need not equal a single member.
        /// </summary>
        public static bool IsValidOption(MessageBoxOptions options)
        {
            return ((~s_validOptionBits & (int)options) == 0);
        }

        public static bool IsValidOptionsEx(MessageBoxOptionsEx optionsEx)
        {
            return ((~s_validOptionsExBits & (int)optionsEx) == 0);
        }

        /// <summary>
        /// Modality is a single choice, so it must equal one member exactly rather than pass a
        /// bit-mask test.
        /// </summary>
        public static bool IsValidModality(MessageBoxModality modality) =>
            (modality == MessageBoxModality.ApplModal) ||
                (modality == MessageBoxModality.SystemModal) ||
                (modality == MessageBoxModality.TaskModal);

        /// <summary>
        /// Set only by the static constructor. With no initializer it starts at zero, so the
        /// constructor's OR builds the mask from nothing.
        /// </summary>
        private static readonly int s_validOptionBits;
        private static readonly int s_validOptionsExBits;
    }

    /// <summary>
    /// Converts between WPF message box enums and native values
    /// </summary>
    internal static class MessageBoxEnumsConverter
    {
        /// <summary>
        /// Converts a MessageBoxResult to a native default button flag.
        /// </summary>
        public static int DefaultResultToButtonNumber(
            MessageBoxResult result,
            MessageBoxButton button)
        {
            // None, and any result that names no button in the set, leaves the first button as
            // default.
            int resultNumber = NativeConstants.MB_DEFBUTTON1;

            if (result != MessageBoxResult.None)
            {
                switch (button)
                {
                    // A lone OK button is always the first button, whatever result was asked for.
                    case MessageBoxButton.OK:
                        resultNumber = NativeConstants.MB_DEFBUTTON1;
                        break;
                    // Buttons are numbered by position: for OKCancel, Cancel is second. A result
                    // such as Yes that isn't in the set falls back to the first.
                    case MessageBoxButton.OKCancel:
                        if (result == MessageBoxResult.Cancel)
                        {
                            resultNumber = NativeConstants.MB_DEFBUTTON2;
                        }
                        else
                        {
                            resultNumber = NativeConstants.MB_DEFBUTTON1;
                        }
                        break;
                    // Yes, No and Cancel occupy positions one, two and three; OK is not in this
                    // set and picks the first.
                    case MessageBoxButton.YesNoCancel:
                        if (result == MessageBoxResult.No)
                        {
                            resultNumber = NativeConstants.MB_DEFBUTTON2;
                        }
                        else if (result == MessageBoxResult.Cancel)
                        {
                            resultNumber = NativeConstants.MB_DEFBUTTON3;
                        }
                        else
                        {
                            resultNumber = NativeConstants.MB_DEFBUTTON1;
                        }
                        break;
                    // No is second; Yes and any other result pick the first.
                    case MessageBoxButton.YesNo:
                        if (result == MessageBoxResult.No)
                        {
                            resultNumber = NativeConstants.MB_DEFBUTTON2;
                        }
                        else
                        {
                            resultNumber = NativeConstants.MB_DEFBUTTON1;
                        }
                        break;
                }
            }

            return resultNumber;
        }

        /// <summary>
        /// Converts a native response to a MessageBoxResult
        /// </summary>
        public static MessageBoxResult NativeResultToMessageBoxResult(int result)
        {
            // Only the four results the WPF button sets can produce are mapped.
            switch (result)
            {
                case NativeConstants.IDOK:
                    {
                        return MessageBoxResult.OK;
                    }
                case NativeConstants.IDCANCEL:
                    {
                        return MessageBoxResult.Cancel;
                    }
                case NativeConstants.IDYES:
                    {
                        return MessageBoxResult.Yes;
                    }
                case NativeConstants.IDNO:
                    {
                        return MessageBoxResult.No;
                    }
                // Any other code becomes None, including the zero the native MessageBox returns on
                // failure.
                default:
                    {
                        return MessageBoxResult.None;
                    }
            }
        }
    }
}
