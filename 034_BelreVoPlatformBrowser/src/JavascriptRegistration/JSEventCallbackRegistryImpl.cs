/*
 * Keeps JavaScript callbacks in a two-level map, from namespace to event name to a list in
 * registration order. Set only appends, so registering the same function twice stores it twice.
 * Get returns the newest entry, Exists checks for any entry, and Clear drops every namespace at
 * once.
 */
using System.Collections.Generic;
using BelreVo.Interop.Browser;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public class JSEventCallbackRegistryImpl : JSEventCallbackRegistry
   {
      public void Set(string eventName, string namespaceName, IJavaScriptFunction callback)
      {
         if (!namespaceToEventsMap.ContainsKey(namespaceName))
         {
            namespaceToEventsMap.Add(namespaceName, new Dictionary<string, List<IJavaScriptFunction>>());
         }
         Dictionary<string, List<IJavaScriptFunction>> eventNameToCallbackListMap = namespaceToEventsMap[namespaceName];
         if (!eventNameToCallbackListMap.ContainsKey(eventName))
         {
            eventNameToCallbackListMap.Add(eventName, new List<IJavaScriptFunction>());
         }
         // Appends without replacing; earlier callbacks stay in the list and remain visible
         // through GetAll.
         eventNameToCallbackListMap[eventName].Add(callback);
      }

      public void Clear()
      {
         namespaceToEventsMap.Clear();
      }

      public bool Exists(string eventName, string namespaceName)
      {
         var list = GetAll(eventName, namespaceName);
         return (list != null && list.Count > 0);
      }

      public virtual IJavaScriptFunction Get(string eventName, string namespaceName)
      {
         var functions = GetAll(eventName, namespaceName);
         if (functions == null || functions.Count == 0)
            return null;

         // Last one wins: after registering f and then g for the same event and namespace, Get
         // returns g.
         return functions[functions.Count - 1];
      }

      /// <summary>
      /// Returns null, not an empty list, when the namespace or event is unknown. Lists are created
      /// only just before an add, so a known event always has at least one entry. A null namespace
      /// or event name makes the dictionary lookup throw.
      /// </summary>
      public IReadOnlyList<IJavaScriptFunction> GetAll(string eventName, string namespaceName)
      {
         Dictionary<string, List<IJavaScriptFunction>> eventToCallbacksMap;
         if (!namespaceToEventsMap.TryGetValue(namespaceName, out eventToCallbacksMap))
         {
            return null;
         }

         List<IJavaScriptFunction> callbacks;
         if (!eventToCallbacksMap.TryGetValue(eventName, out callbacks))
         {
            return null;
         }

         // The read-only wrapper views the live list, so later Set calls for the same event show
         // up in it.
         return callbacks.AsReadOnly();
      }

      private readonly Dictionary<string, Dictionary<string, List<IJavaScriptFunction>>> namespaceToEventsMap =
         new Dictionary<string, Dictionary<string, List<IJavaScriptFunction>>>();
   }
}
