/*
 * Carries a new title string through the MVVM Light messenger, with a flag telling receivers
 * whether the title came from a default.
 */
using GalaSoft.MvvmLight.Messaging;

namespace ScriptBuilder
{
    public class TitleMessage : GenericMessage<string>
    {
        public TitleMessage(string newTitle, bool isDefault = false) : base(newTitle)
        {
            this.IsResultOfDefault = isDefault;
        }

        public bool IsResultOfDefault { get; private set; }
    }
}
