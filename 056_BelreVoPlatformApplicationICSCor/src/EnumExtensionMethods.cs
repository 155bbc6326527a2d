using System;
using System.Linq;
using System.Collections.Generic;
using System.Reflection;
using System.ComponentModel;
using System.Collections.Concurrent;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// Extension Methods to simplify access to information on Enums.
    /// </summary>
    /// <remarks>
    /// These extensions include abilities to get the attributes & descriptions associated with
    /// the values, as well as simplifying the ability to enumerate the values in an enum.
    /// </remarks>
   public static class EnumExtensionMethods
    {
        /// <summary>
        /// Cache of Enum values -> their descriptions.
        /// </summary>
        private static readonly ConcurrentDictionary<Enum, string> DescriptionCache =
            new ConcurrentDictionary<Enum, string>();

        /// <summary>
        /// Dictionary of descriptions -> Enum values for each Enum type.
        /// </summary>
        /// <remarks>
        /// This is a cache of the enums and their descriptions.  Lookup for a description starts at the
        /// _outer dictionary_, ex. DescriptionToEnumCache[typeof(MyEnum)], then goes to the _inner dictionary_
        /// Description -> Enum Value.
        /// </remarks>
        private static readonly ConcurrentDictionary<Type, IDictionary<string, Enum>> DescriptionToEnumCache =
            new ConcurrentDictionary<Type, IDictionary<string, Enum>>();

        /// <summary>
        /// Enumerates the values of the Enum type T.
        /// </summary>
        public static IEnumerable<T> EnumAsEnumerable<T>(  this Type tEnum )
        {
            // The tEnum argument is ignored; the values come from T alone, and the cast fails if T
            // is not an enum.
            return from object c in Enum.GetValues( typeof(T) ) select (T)c;
        }

        /// <summary>
        /// Looks up the Enum corresponding to the provided description (performs a cached reverse lookup).
        /// </summary>
        /// <typeparam name="T">The Enum type.</typeparam>
        /// <param name="tEnum">The type of the Enum.</param>
        /// <param name="description">The description to search for.</param>
        /// <param name="result">The resulting Enum object of type T (or null if no Enum object is found).</param>
        /// <returns>True, or false if the description is not found in the Enum type.</returns>
        public static bool TryGetEnumFromDescription<T>( this Type tEnum, string description, out T result )
        {
            // result is set before any early return, so callers always see default(T) on failure.
            result = default(T);

            // A null or empty description never matches, even when a value has an empty
            // Description.
            if( string.IsNullOrEmpty( description ) )
            {
                return false;
            }

            if (tEnum == null)
            {
                return false;
            }

            IDictionary<string, Enum> descriptionToEnum;

            // Get the description -> Enum dictionary, or cache it if not available.

            if (!DescriptionToEnumCache.TryGetValue(tEnum, out descriptionToEnum))
            {
                // Several threads may build the map for the same type at once. TryAdd keeps the
                // first one, and a losing thread still uses its own complete copy, which holds the
                // same entries.
                descriptionToEnum = new Dictionary<string, Enum>();

                // Values with no DescriptionAttribute are left out, so they cannot be found by
                // description.
                foreach ( Enum e in Enum.GetValues(tEnum))
                {
                    string currentDescription;

                    if( e.TryGetDescription( out currentDescription ) )
                    {
                        // A description shared by two values throws, and because that happens
                        // before TryAdd, nothing is cached for the type and every later call
                        // throws again.
                        if( descriptionToEnum.ContainsKey( currentDescription ) )
                        {
                            throw new InvalidOperationException(string.Format("Enum type '{0}' contains more than value with description '{1}'", tEnum, currentDescription));
                        }

                        descriptionToEnum[currentDescription] = e;
                    }
                }

                // The inner dictionary is never written after this, so reading it from several
                // threads only reads.
                DescriptionToEnumCache.TryAdd( tEnum, descriptionToEnum );
            }

            Enum foundEnum;

            if( !descriptionToEnum.TryGetValue( description, out foundEnum ) )
            {
                return false;
            }

            // ReSharper disable once ConvertIfStatementToReturnStatement
            if ( foundEnum != null )
            {
                // The cast through object fails at run time if T does not match tEnum.
                result = (T) ((object) foundEnum);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Looks up the Enum corresponding to the provided description (performs a cached reverse lookup).
        /// </summary>
        /// <param name="tEnum">The type of the Enum.</param>
        /// <param name="description">The description to search for.</param>
        /// <returns>The corresponding Enum value.</returns>
        /// <exception cref="System.InvalidOperationException">Thrown if the given description cannot be found in the Enum.</exception>
        public static Enum GetEnumFromDescription(this Type tEnum, string description)
        {
            Enum foundEnum;

            // A null tEnum, or a null or empty description, also ends up here as a not-found
            // error.
            if (!TryGetEnumFromDescription(tEnum, description, out foundEnum))
            {
                throw new InvalidOperationException( "Could not find Enum from description" );
            }

            return foundEnum;
        }

        /// <summary>
        /// Gets the attributes present on the Enum value e.
        /// </summary>
        /// <param name="e">The Enum value.</param>
        /// <returns>A list of attributes on the given Enum value.</returns>
        public static IList<Attribute> GetAttributes( this Enum e )
        {
            return e.GetAttributes(null);
        }

        /// <summary>
        /// Gets the attributes present on the Enum value e.
        /// </summary>
        /// <param name="e">The Enum value.</param>
        /// <param name="requestedAttributeType">
        /// A specific attribute type that should be returned, or null, or
        /// an empty list is returned if the attribute is not found, or null if there are no attributes.
        /// </param>
        /// <returns>
        /// A list of attributes on the given Enum value, which corresponded to the requested type passed
        /// in requestedAttributeType (which may be null).
        /// </returns>
        public static IList<Attribute> GetAttributes( this Enum e, Type requestedAttributeType )
        {
            // The lookup is by the value's name, so a combined flags value or a number with no
            // name matches no member and gives null.
            MemberInfo[] memInfo = e.GetType().GetMember( e.ToString() );

            if (memInfo != null && memInfo.Length > 0 )
            {
                // Passing false means inherited attributes are not searched.
                object[] allAttributes = (requestedAttributeType == null) ?
                                             memInfo[0].GetCustomAttributes(false) :
                                             memInfo[0].GetCustomAttributes(requestedAttributeType, false);

                if( allAttributes != null )
                {
                    return allAttributes.OfType<Attribute>().ToList();
                }
            }

            // Null, not an empty list, means that no matching member was found.
            return null;
        }

        /// <summary>
        /// Gets a specific attribute on the given Enum value e.
        /// </summary>
        /// <typeparam name="T">The attribute type to find.</typeparam>
        /// <param name="e">The Enum value to search.</param>
        /// <returns>The attribute associated with the given Enum value, or null.</returns>
        public static T GetAttribute<T>(  this Enum e )
            where T : Attribute
        {
            Type t = typeof( T );

            // Null from GetAttributes is replaced by an empty list, so this returns null instead
            // of throwing.
            return ( GetAttributes( e, t ) ?? new List<Attribute>() ).FirstOrDefault() as T;
        }

        /// <summary>
        /// Gets the associated attributes of a specific type on a given Enum value e.
        /// </summary>
        /// <typeparam name="T">The attribute type to find.</typeparam>
        /// <param name="e">The Enum value to search.</param>
        /// <returns>The list of any attributes that are found.</returns>
        public static IList<T> GetAttributes<T>( this Enum e )
            where T : Attribute
        {
            Type t = typeof( T );

            // Cast<T> is safe because GetAttributes was filtered to type T.
            return ( GetAttributes( e, t ) ?? new List<Attribute>() ).Cast<T>().ToList();
        }

        /// <summary>
        /// Tries to get the Description attribute off the Enum value.
        /// </summary>
        /// <param name="e">the enum value.</param>
        /// <param name="description">On success, the Description associated with the enum value.</param>
        /// <returns>true if found, false otherwise.</returns>
        public static bool TryGetDescription( this Enum e, out string description )
        {
             // Only values that have a description are cached, so values without one are looked up
             // by reflection again on every call.
             if ( !DescriptionCache.TryGetValue( e, out description ) )
            {
                IList<Attribute> attributes = e.GetAttributes( typeof( DescriptionAttribute ) );

                if( attributes == null || attributes.Count == 0 )
                {
                    return false;
                }

                // Only the first DescriptionAttribute is used; DescriptionAttribute allows only
                // one per member.
                DescriptionCache[e] = description = ((DescriptionAttribute) attributes[0]).Description;
            }

            return true;
        }

        /// <summary>
        /// Gets the Description attribute on the Enum value.
        /// </summary>
        /// <param name="e">The enum value.</param>
        /// <returns>The Description attribute associated with the given Enum.</returns>
        public static string GetDescription( this Enum e )
        {
            string result;

            TryGetDescription( e, out result );

            // Both a missing description and a null one give an empty string.
            return result ?? string.Empty;
        }


        /// <summary>
        /// Wrapper for Enum.TryParse method, with ignoreCase to false
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="value"></param>
        /// <param name="result"></param>
        /// <returns></returns>
        public static bool TryParse<T>(string value, out T result)
        {
            // The match is case-sensitive.
            return TryParse(value, false, out result);
        }

        /// <summary>
        /// Tries to parse the string value, assigned to the generic type.
        /// </summary>
        /// <typeparam name="T">Specifies the enumerated type.</typeparam>
        /// <param name="value">String representing the enumerated type.</param>
        /// <param name="ignoreCase">Ignore the case of the value when parsing.</param>
        /// <param name="result">Returns the parsed enumerated value or defaults to enum's first item value.</param>
        /// <returns>True if the value was parsed in a  legible fashion, false otherwise.</returns>
        public static bool TryParse<T>(string value, bool ignoreCase, out T result)
        {
            try
            {
                // Enum.Parse also accepts numeric strings, including numbers that match no defined
                // value, so those return true. A null value throws ArgumentNullException, which is
                // an ArgumentException and is caught here.
                result = (T)Enum.Parse(typeof(T), value, ignoreCase);
                return true;
            }
            catch (ArgumentException)
            {
                // The result here is default(T), which is the value 0, not the first declared
                // member.
                result = default(T);
                return false;
            }
            catch (OverflowException)
            {
                result = default(T);
                return false;
            }
        }
    }
}
