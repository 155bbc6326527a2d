/*
 * Declares a sealed class whose only member is a private WindowChrome field.
 */
namespace OptimizationHack
{

    sealed class KeepShellAsReferenceHack
    {
        private Microsoft.Windows.Shell.WindowChrome _wc;
    }
}
