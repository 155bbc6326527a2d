/*
 * Runs a callback synchronously on the current WPF application's dispatcher, so the caller blocks
 * until it finishes.
 */
using System;
using System.Windows;
using BelreVo.OiRemote.Windows.Interfaces;

namespace BelreVo.OiRemote.Windows.Services
{
    public class ApplicationCurrentDispatcher : IDispatcher
    {
        public void Invoke(Action callback)
        {
            Application.Current.Dispatcher.Invoke(callback);
        }
    }
}
