/*
 * Maps names to definition types by scanning the executing assembly once for classes marked with
 * CustomDataItemDefinitionAttribute. The factory looks up a type by name and builds it through
 * reflection with an id and an argument dictionary.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    //Store for all the classes marked as custom data item definitions.
    internal sealed class CustomDataSourceStore
    {
        #region interface

        public static CustomDataSourceStore GetInstance()
        {
            return _instance.Value;
        }

        #endregion

        #region publics

        public Type GetCustomType(string customKey)
        {
            // An unknown key throws KeyNotFoundException.
            return _dataItemDefinitions[customKey];
        }

        #endregion

        #region privates

        private CustomDataSourceStore()
        {
            // Only the executing assembly is scanned, so marked types elsewhere are never found.
            // Only the marked types themselves are taken; a subclass would repeat its base's name.
            var types = Assembly.GetExecutingAssembly().GetTypes()
                                .Where(x => System.Attribute.IsDefined(x, typeof(CustomDataItemDefinitionAttribute), false));
            // The key is the attribute's ToString result; two types with the same name make
            // ToDictionary throw, which surfaces from the Lazy on first use.
            _dataItemDefinitions = types.ToDictionary(
                t => t.GetCustomAttributes(typeof(CustomDataItemDefinitionAttribute), false)
                      .Single().ToString(),
                t => t
                );
        }

        /// <summary>
        /// Lazy defers the assembly scan to the first GetInstance call and runs it once.
        /// </summary>
        private static readonly Lazy<CustomDataSourceStore> _instance
            = new Lazy<CustomDataSourceStore>(() => new CustomDataSourceStore());

        #endregion

        #region members

        private readonly Dictionary<string, Type> _dataItemDefinitions;

        #endregion
    }
    internal sealed class CustomDataSourceFactory
    {
        #region factory
        internal static IDataItemDefinition CreateDataItemDefinition(string type, string id, IDictionary<string, string> args)
        {
            var dataType = CustomDataSourceStore.GetInstance().GetCustomType(type);

            var p = new object[]
            {
                id,
                args
            };

            // Public and non-public constructors are both considered; the type needs a constructor
            // accepting the id string and the argument dictionary.
            return (IDataItemDefinition)Activator.CreateInstance(dataType, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, p, System.Globalization.CultureInfo.InvariantCulture);
        }
        #endregion
    }
}
