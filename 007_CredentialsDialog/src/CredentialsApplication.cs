/*
 * Hosts a credentials control as the root visual of a WPF component application and passes the
 * application State to it on Load and Save. Load and Save use the control field, so they depend on
 * CreateRootVisual having run first.
 */
using System.Windows.Media;
using BelreVo.Platform.ApplicationInterface;

namespace CredentialsDialog
{
    public class CredentialsApplication : WpfComponentApplication
    {
        private CredentialsControl control = null;

        protected override Visual CreateRootVisual()
        {
            control = new CredentialsControl(this);

            PropertyChanged +=
                (s, e) =>
                {
                    HandlePropertyChanged(e.PropertyName);
                };

            return control;
        }
        private void HandlePropertyChanged(string name)
        {
        }

        public override void Load()
        {
            control.Load(State);
        }

        public override void Save()
        {
            control.Save(State);
        }
    }
}
