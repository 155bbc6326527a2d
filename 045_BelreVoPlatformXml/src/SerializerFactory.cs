/*
 * Hands out one XmlSerializer per type and caches each one for reuse. GetSerializer checks the
 * type cache under a lock, and on a miss ManifestSerializer first asks a pregenerated companion
 * assembly for a serializer, then builds one at runtime if that fails. The companion assembly's
 * contract object is cached by full assembly name, including failed loads.
 */
using System;
using System.Reflection;
using System.Xml.Serialization;
using System.Collections.Generic;

namespace BelreVo.Platform.Xml
{
    public static class SerializerFactory
    {
        private static Dictionary<Type, XmlSerializer> serializerCache;

        /// <summary>
        /// A null value records that the companion assembly failed to load, so the load is not
        /// tried again.
        /// </summary>
        private static Dictionary<string, XmlSerializerImplementation> implementorCache;

        static SerializerFactory()
        {
            serializerCache = new Dictionary<Type, XmlSerializer>();
            implementorCache = new Dictionary<string, XmlSerializerImplementation>();
        }

        public static XmlSerializer GetSerializer(Type t)
        {
            // The lock is held during creation, so two callers asking for the same type get one
            // instance; implementorCache is only reached from inside this lock.
            lock (serializerCache)
            {
                XmlSerializer ser;
                if (serializerCache.TryGetValue(t, out ser))
                    return ser;
                else
                    return serializerCache[t] = ManifestSerializer(t);
            }
        }

        private static XmlSerializerImplementation GetImplementor(Type t)
        {
            var an = new AssemblyName(t.Assembly.FullName);
            // Only the simple name changes: assembly "Foo" becomes "Foo.XmlSerializers", keeping
            // its version, culture and public key token.
            an.Name += ".XmlSerializers";
            string name = an.FullName;

            XmlSerializerImplementation implementor;
            if (implementorCache.TryGetValue(name, out implementor))
                return implementor;

            Assembly assembly = null;
            try
            {
                assembly = Assembly.Load(an);
            }
            catch
            {
                assembly = null;
            }

            if (assembly == null)
            {
                implementorCache[name] = null;
                return null;
            }
            else
            {
                // Passing true means a loaded assembly that lacks the contract type throws here
                // instead of falling back.
                implementor = (XmlSerializerImplementation)Activator.CreateInstance(assembly.GetType("Microsoft.Xml.Serialization.GeneratedAssembly.XmlSerializerContract", true));
                implementorCache[name] = implementor;
                return implementor;
            }
        }

        private static XmlSerializer ManifestSerializer(Type t)
        {
            XmlSerializerImplementation implementor = GetImplementor(t);
            XmlSerializer ser = null;
            if (implementor != null)
                ser = implementor.GetSerializer(t);

            if (ser == null) //If that didn't work, create serializer normally
                ser = new XmlSerializer(t);

            return ser;
        }
    }
}
