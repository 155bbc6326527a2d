using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// Keeps the properties that the base ComponentApplication owns (its title and active symbols)
    /// in the host's state: read on load and on host updates, written on save and on export to a
    /// script. Subclasses keep their own keys in the same state, and the properties they mark
    /// [ApplicationState] are kept by name.
    /// </summary>
    internal class ApplicationStateProcessor
    {
        private const string TitleKey = "Title";
        private const string ActiveSymbolsKey = "ActiveSymbols";

        private readonly ComponentApplication _app;

        internal ApplicationStateProcessor(ComponentApplication app)
        {
            _app = app;
        }

        internal void Load()
        {
            Read(_app.InternalState);
            ReadMarked(_app.InternalState, a => a.IsPersistent);
        }

        /// <summary>
        /// Keys missing from the update keep their current values.
        /// </summary>
        internal void Merge(ApplicationState state)
        {
            Read(state);
            ReadMarked(state, a => a.IsMutable);
        }

        internal void Save()
        {
            Write(_app.InternalState);
            foreach (var property in Marked(a => a.IsPersistent))
            {
                _app.InternalState.Write(property.Name, property.GetValue(_app));
            }
        }

        internal void ExportScript(ApplicationState state)
        {
            Write(state);
        }

        /// <summary>
        /// Values come from the host, so the host is not notified of them again.
        /// </summary>
        private void Read(ApplicationState state)
        {
            if (state.Read(TitleKey, out string title))
            {
                _app.Set(TitleKey, title, false);
            }

            // The host hands arrays back as object arrays.
            if (state.Read(ActiveSymbolsKey, out object symbols) && symbols is IEnumerable symbolSequence)
            {
                _app.Set(ActiveSymbolsKey, symbolSequence.Cast<object>().Select(Convert.ToString).ToArray(), false);
            }
        }

        private void Write(ApplicationState state)
        {
            if (_app.Title != null)
            {
                state.Write(TitleKey, _app.Title);
            }

            state.Write(ActiveSymbolsKey, (_app.ActiveSymbols ?? Enumerable.Empty<string>()).ToArray());
        }

        /// <summary>
        /// The component's properties marked [ApplicationState] that the condition selects.
        /// </summary>
        private IEnumerable<PropertyInfo> Marked(Func<ApplicationStateAttribute, bool> condition)
        {
            return _app.GetType().GetProperties()
                .Where(p => p.GetCustomAttribute<ApplicationStateAttribute>() is ApplicationStateAttribute a && condition(a) && p.CanRead && p.CanWrite);
        }

        private void ReadMarked(ApplicationState state, Func<ApplicationStateAttribute, bool> condition)
        {
            foreach (var property in Marked(condition))
            {
                if (state.Read(property.Name, out object value))
                {
                    property.SetValue(_app, value);
                }
            }
        }
    }
}
