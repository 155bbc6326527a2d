using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows.Data;

namespace CredentialsDialog
{
    /// <summary>
    /// Wraps one input control with a replaceable list of rules and marks the control invalid
    /// through its binding when a rule fails.
    /// </summary>
    public abstract class Validator
    {
        // Define a validation rule as a function pointer.
        // We do this rather than create so many classes with ValidationRule base
        public delegate bool ValidateDelegate(string text, out string errorMessage);

        /// <summary>
        /// Shared delegate instances; SetRules takes these in place of separate ValidationRule
        /// classes.
        /// </summary>
        public static ValidateDelegate NonEmpty = nonEmptyRule;
        public static ValidateDelegate Numeric = numericRule;

        public abstract string Read();
        public abstract void Write(string text);

        protected BindingExpression bindingExpression;
        protected Control control;

        public static Validator Create(TextBox target, params ValidateDelegate[] rules)
        {
            return new TextBoxValidator(target, rules);
        }

        public static Validator Create(PasswordBox target, params ValidateDelegate[] rules)
        {
            return new PasswordBoxValidator(target, rules);
        }

        private List<Validator.ValidateDelegate> rules = new List<Validator.ValidateDelegate>();

        protected Validator( params ValidateDelegate[] rules )
        {
            this.rules.AddRange(rules);
        }

        /// <summary>
        /// Replaces rather than adds, so calling with no arguments leaves a field that always
        /// validates.
        /// </summary>
        public void SetRules(params ValidateDelegate[] rules)
        {
            this.rules.Clear();
            this.rules.AddRange(rules);
        }

        public bool Validate()
        {
            bool allValid = true;
            string value = Read();

            foreach ( ValidateDelegate rule in rules )
            {
                string errorMessage;
                // The message a rule returns is not used; only its pass or fail result counts.
                if (rule(value, out errorMessage) == false)
                {
                    allValid = false;
                }
            }

            // Error styling is applied or removed on every call, so a field fixed since the last
            // OK press loses its mark.
            if (allValid == false)
            {
                ShowError();
            }
            else
            {
                ClearError();
            }
            return allValid;
        }

        // flag whatever we're looking at as invalid
        public void ShowError()
        {
            // build an error we can show in controls
            ValidationError e = new ValidationError(new DataErrorValidationRule(), bindingExpression);
            e.ErrorContent = "This is not a valid e-mail address";

            // then display it with flashing borders
            Validation.MarkInvalid(bindingExpression, e);
        }

        public void ClearError()
        {
            // remove styling applied for an invalid entry
            Validation.ClearInvalid(bindingExpression);
        }

        public bool SetFocusMaybe()
        {
            // Visibility is the control's own; a control inside a collapsed group still reports
            // Visible, so Focus may not take effect there.
            if (control.Visibility == System.Windows.Visibility.Visible)
            {
                control.Focus();
                return true;
            }
            return false;
        }

        // trivial validations
        // note that we want to annotate to UI fields here
        // the function returns false if this is invalid and returns an errorMessage if it is invalid
        static bool nonEmptyRule( string text, out string errorMessage )
        {
            // Whitespace passes; only null or an empty string fails.
            if (string.IsNullOrEmpty(text))
            {
                errorMessage = "cannot be null";
                return false;
            }
            errorMessage = null;
            return true;
        }
        static bool numericRule( string text, out string errorMessage )
        {
            int i;
            // Uses int.TryParse with the current culture, so values outside the int range, for
            // example "3000000000", fail.
            if (int.TryParse(text, out i) == false)
            {
                errorMessage = "must be numeric";
                return false;
            }
            errorMessage = null;
            return true;
        }
    }

    public class TextBoxValidator : Validator
    {
        private TextBox textBox;

        // data binding for text helps to annotate the UI fields with errors
        private string textBindingSource = "";
        public string TextBindingSource
        {
            get { return textBindingSource; }
            set { textBindingSource = value; }
        }

        public TextBoxValidator( TextBox target, params ValidateDelegate[] rules) : base( rules )
        {
            textBox = target;
            control = target;
            Bind();
        }

        public override string Read()
        {
            return textBox.Text;
        }
        public override void Write(string text)
        {
            textBox.Text = text;
        }
        private void Bind()
        {
            // An explicit trigger means typing never writes to TextBindingSource; the binding
            // exists only so Validation.MarkInvalid has an expression to attach to.
            Binding b = new Binding("TextBindingSource");
            b.Source = this;
            b.UpdateSourceTrigger = UpdateSourceTrigger.Explicit;
            textBox.SetBinding(TextBox.TextProperty, b );
            bindingExpression = textBox.GetBindingExpression(TextBox.TextProperty);
        }
    }

    public class PasswordBoxValidator : Validator
    {
        private PasswordBox passwordBox;

        // this data binding here is actually pretty pointless.
        // you can't tell a PasswordBox to highlight itself as invalid
        // ... or annotate it with error text
        // ... or re-style it in any way based on validity, because the original designers of PasswordBox never intended you to hack it
        public char PasswordBindingSource
        {
            get { return passwordBindingSource; }
            set { passwordBindingSource = value; }
        }
        /// <summary>
        /// Bound to PasswordChar because PasswordBox has no bindable text property; the binding
        /// only supplies an expression for MarkInvalid.
        /// </summary>
        public char passwordBindingSource = '●';

        public PasswordBoxValidator(PasswordBox target, params ValidateDelegate[] rules) : base( rules )
        {
            passwordBox = target;
            control = target;
            Bind();
        }

        public override string Read()
        {
            return passwordBox.Password;
        }
        public override void Write(string text)
        {
            passwordBox.Password = text;
        }
        private void Bind()
        {
            Binding b = new Binding("PasswordBindingSource");
            b.Source = this;
            b.UpdateSourceTrigger = UpdateSourceTrigger.Explicit;
            // The source sets the mask character the box displays, so changing
            // passwordBindingSource changes what the user sees.
            passwordBox.SetBinding(PasswordBox.PasswordCharProperty, b );
            bindingExpression = passwordBox.GetBindingExpression(PasswordBox.PasswordCharProperty);
        }
    }
}
