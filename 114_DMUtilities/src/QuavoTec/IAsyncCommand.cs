/*
 * Extends ICommand with a typed, awaitable execute and a typed can-execute check.
 */
using System.Threading.Tasks;
using System.Windows.Input;

namespace QuavoTec
{
    public interface IAsyncCommand<T> : ICommand
    {
        Task ExecuteAsync(T parameter);
        bool CanExecute(T parameter);
    }
}
