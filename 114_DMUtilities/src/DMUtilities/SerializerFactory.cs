/*
 * Hands out XmlSerializer instances cached per type. It prefers serializers from a pregenerated
 * assembly named after the type's assembly with an .XmlSerializers suffix, and otherwise builds
 * one from the type. GetSerializer holds a lock on SerializerCache for the whole lookup and
 * creation. ImplementorCache is only reached through that path, so both dictionaries are used
 * under the one lock.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Xml.Serialization;

namespace DMUtilities
{
    public static class SerializerFactory
    {
        static SerializerFactory()
        {
            SerializerCache = new Dictionary<Type, XmlSerializer>();
            ImplementorCache = new Dictionary<string, XmlSerializerImplementation>();
        }

        private static readonly Dictionary<Type, XmlSerializer> SerializerCache;

        private static readonly Dictionary<string, XmlSerializerImplementation> ImplementorCache;

        public static XmlSerializer GetSerializer(Type t)
        {
            lock (SerializerCache)
            {
                if (SerializerCache.TryGetValue(t, out var serializer))
                {
                    return serializer;
                }

                // The first request for a type builds and stores its serializer, and later
                // requests get the same instance.
                return SerializerCache[t] = ManifestSerializer(t);
            }
        }

        [DebuggerStepThrough]
        private static XmlSerializerImplementation GetImplementor(Type t)
        {
            var name = new AssemblyName(t.Assembly.FullName);

            name.Name += ".XmlSerializers";

            var assemblyFullName = name.FullName;

            if (ImplementorCache.TryGetValue(assemblyFullName, out var implementor))
            {
                return implementor;
            }

            Assembly assembly;

            try
            {
                assembly = Assembly.Load(name);
            }
            catch
            {
                assembly = null;
            }

            if (assembly == null)
            {
                // A missing serializer assembly is cached as null, so later types from the same
                // assembly skip the load attempt.
                ImplementorCache[assemblyFullName] = null;

                return null;
            }

            // GetType is called with throwOnError true, so a loaded assembly without the contract
            // type throws out of GetSerializer and nothing is cached.
            implementor =
                (XmlSerializerImplementation)Activator.CreateInstance(
                    assembly.GetType("Microsoft.Xml.Serialization.GeneratedAssembly.XmlSerializerContract", true));

            ImplementorCache[assemblyFullName] = implementor;

            return implementor;
        }

        private static XmlSerializer ManifestSerializer(Type t)
        {
            var implementor = GetImplementor(t);

            XmlSerializer serializer = null;

            if (implementor != null)
            {
                serializer = implementor.GetSerializer(t);
            }

            if (serializer == null)
            {
                serializer = new XmlSerializer(t);
            }

            return serializer;
        }
    }
}
