/*
 * Registry of every shape operation class in the assembly, keyed by OperationName and built once
 * through reflection in the static constructor. A container property whose name matches a key and
 * whose value is non-null selects that operation. ResolveFromJson returns the first such match.
 * PerformOperations runs every match, with the RunFirst group before the RunLast group. The result
 * is NotImplemented when nothing matches, Failure when any operation reports it, and otherwise
 * Success.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using BelreVo.Utilities.Office.Finster.Attributes;
using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Utilities;

namespace BelreVo.Utilities.Office.Finster.Operations
{
    internal static class OperationsMap
    {
        /// <summary>
        /// Holds one shared instance per operation type. Two types with the same OperationName
        /// would make Add throw inside the static constructor, which surfaces as a
        /// TypeInitializationException.
        /// </summary>
        private static Dictionary<string, IFinsterShapeOperation> _map = new Dictionary<string, IFinsterShapeOperation>();

        static OperationsMap()
        {
            // Keeps classes that implement IFinsterShapeOperation. Each of them needs a public
            // parameterless constructor, or Activator.CreateInstance throws while the map is being
            // built.
            var typesWithOperations = Assembly
                                      .GetExecutingAssembly()
                                      .GetTypes()
                                      .Where(t => t.GetInterfaces().Contains(typeof(IFinsterShapeOperation)) && t.IsClass);

            foreach (var type in typesWithOperations)
            {
                // The same instance serves every call, so any state it holds is shared across
                // operations.
                var instance = Activator.CreateInstance(type) as IFinsterShapeOperation;

                if (instance != null) //it will always be instance of operation type
                {
                    _map.Add(instance.OperationName, instance);
                }
            }
        }

        public static IFinsterShapeOperation GetOperation(string name)
        {
            IFinsterShapeOperation operation;
            // An unknown name throws an ArgumentException instead of returning null.
            if (_map.TryGetValue(name, out operation))
                return operation;

            else
                throw new ArgumentException($"Operation {name} does not exist");
        }

        /// <summary>
        /// Reflection does not guarantee any particular property order, so if several matching
        /// properties are set, which one wins is not fixed. Returns null when no matching property
        /// has a value.
        /// </summary>
        public static IFinsterShapeOperation ResolveFromJson(IFinsterOperationContainer jsonObject)
        {
            //first one to have non-null value wins
            foreach (var propertyInfo in jsonObject.GetType().GetProperties().Where(x => _map.ContainsKey(x.Name)))
            {
                var type = propertyInfo.PropertyType;
                var value = propertyInfo.GetValue(jsonObject);

                if (value != null)
                    return _map[propertyInfo.Name];
            }
            return null;
        }

        public static OperationStatus PerformOperations(IFinsterOperationContainer container, PowerPointUtilities powerPointUtils, SlideModification slideModification,
                                                        string shapeId, ActionType action, ParseContext context)
        {
            var operationsList = new List<Tuple<IFinsterShapeOperation, OperationPriority>>();

            PropertyInfo[] properties = container.GetType().GetProperties();
            OperationStatus result = OperationStatus.NotImplemented;
            foreach (var propertyInfo in properties.Where(x => _map.ContainsKey(x.Name)))
            {
                var type = propertyInfo.PropertyType;
                var value = propertyInfo.GetValue(container);

                if (value != null)
                {
                    // A property without OperationPriorityAttribute defaults to RunFirst.
                    var attribute = propertyInfo.GetCustomAttributes<OperationPriorityAttribute>().FirstOrDefault();
                    var priority = OperationPriority.RunFirst;
                    if (attribute != null)
                        priority = attribute.Priority;

                    operationsList.Add(new Tuple<IFinsterShapeOperation, OperationPriority>(_map[propertyInfo.Name], priority));
                }
            }

            // Success only means that at least one operation matched. With no matches, the result
            // stays NotImplemented and nothing runs.
            if (operationsList.Count > 0)
                result = OperationStatus.Success;

            // Within each group, operations run in property enumeration order. A Failure does not
            // stop later operations, but an exception from any operation propagates and skips the
            // rest.
            foreach (var runFirst in operationsList.Where(x => x.Item2 == OperationPriority.RunFirst))
            {
                if (runFirst.Item1.Perform(powerPointUtils, slideModification, shapeId, container, action, context) == OperationStatus.Failure)
                    result = OperationStatus.Failure;
            }
            foreach (var runLast in operationsList.Where(x => x.Item2 == OperationPriority.RunLast))
            {
                if (runLast.Item1.Perform(powerPointUtils, slideModification, shapeId, container, action, context) == OperationStatus.Failure)
                    result = OperationStatus.Failure;
            }

            return result;
        }
    }
}
