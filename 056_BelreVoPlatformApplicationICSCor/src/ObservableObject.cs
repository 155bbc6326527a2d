/*
 * Gives derived classes a registry of named observable properties and the factory methods that
 * fill it. Each creation overload ends in an overridable *Core method that builds the property
 * object, then in RegisterProperty. RegisterProperty rejects a duplicate name, starts the
 * property's initialization and forwards its typed change event to OnPropertyChanged with the
 * property's name. Bound and transformed properties and collections look up their source on
 * another ObservableObject by name, so the source property must already be registered there with a
 * matching type. EnsureInitializedAsync lets callers wait on the initialization of every property
 * registered so far.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using log4net;


namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// Derived classes call the factories below and keep the returned property objects to read and
    /// write values. The base class keeps the same objects in _Properties so that other
    /// ObservableObjects can find them by name.
    /// </summary>
    public abstract class ObservableObject : ObservableBase
    {
        /// <summary>
        /// Shared by all instances and used only for the debug trace in RegisterProperty.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(ObservableObject));

        /// <summary>
        /// Maps each property's Name to the property. Keys use the default string comparer, so
        /// names are case-sensitive: "Title" and "title" would be two separate entries.
        /// RegisterProperty is the only writer and never replaces an existing entry.
        /// </summary>
        private readonly IDictionary<string, ObservablePropertyBase> _Properties;


        /// <summary>
        /// This is a live view of the dictionary, not a snapshot. Registering a property while a
        /// caller is still enumerating it makes that enumeration throw InvalidOperationException.
        /// </summary>
        internal IEnumerable<ObservablePropertyBase> Properties { get { return _Properties.Values; } }


        /// <summary>
        /// ToArray takes each property's own EnsureInitializedAsync task at the moment of the call,
        /// and Tasks.WhenAll combines them. A property registered after this call is not part of
        /// the returned task.
        /// </summary>
        public Task EnsureInitializedAsync()
        {
            return Tasks.WhenAll(_Properties.Values.Select(p => p.EnsureInitializedAsync()).ToArray());
        }

        protected ObservableObject()
        {
            _Properties = new Dictionary<string, ObservablePropertyBase>();
        }


        /// <summary>
        /// The value starts as default(T), which is null for reference types and 0 for int. Values
        /// are compared with EqualityComparer&lt;T&gt;.Default, so assigning a value equal to the
        /// current one raises no change.
        /// </summary>
        protected ObservableProperty<T> CreateProperty<T>(string name)
        {
            Requires.NotNull(name, "name");

            return CreateProperty<T>(name, default(T), EqualityComparer<T>.Default.Equals);
        }

        /// <summary>
        /// A property named by an accessor (<c>() => Property</c>).
        /// </summary>
        protected ObservableProperty<T> CreateProperty<T>(System.Linq.Expressions.Expression<Func<T>> property, T initialValue)
        {
            // The name comes from the outermost member access in the lambda body, so () => Title
            // registers "Title", while () => Title.Length registers "Length". A body that is not a
            // member access, such as a method call, makes the cast throw InvalidCastException.
            return CreateProperty<T>(((System.Linq.Expressions.MemberExpression)property.Body).Member.Name, initialValue);
        }

        protected ObservableProperty<T> CreateProperty<T>(string name, T initialValue)
        {
            Requires.NotNull(name, "name");

            return CreateProperty<T>(name, initialValue, EqualityComparer<T>.Default.Equals);
        }

        /// <summary>
        /// A caller-supplied comparison replaces the default. For example, (a, b) =&gt;
        /// ReferenceEquals(a, b) makes SetValue report a change for two distinct but equal objects.
        /// </summary>
        protected ObservableProperty<T> CreateProperty<T>(string name, Func<T, T, bool> equalityComparer)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(equalityComparer, "equalityComparer");

            return CreateProperty<T>(name, default(T), equalityComparer);
        }

        /// <summary>
        /// Every CreateProperty overload ends here: the property is built through the overridable
        /// core method and then registered.
        /// </summary>
        protected ObservableProperty<T> CreateProperty<T>(string name, T initialValue, Func<T, T, bool> equalityComparer)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(equalityComparer, "equalityComparer");

            // The property object exists before registration. If RegisterProperty throws for a
            // duplicate name, this instance is dropped and is never connected to
            // OnPropertyChanged.
            var p = CreatePropertyCore(name, initialValue, equalityComparer);
            RegisterProperty(p);
            return p;
        }


        /// <summary>
        /// An override can return a subclass of ObservableProperty&lt;T&gt;; the caller registers
        /// whatever is returned. EditorBrowsableState.Never hides this method from editor
        /// completion lists.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        protected virtual ObservableProperty<T> CreatePropertyCore<T>(string name, T initialValue, Func<T, T, bool> equalityComparer)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(equalityComparer, "equalityComparer");
            
            return new ObservableProperty<T>(name, this, initialValue, equalityComparer);
        }


        /// <summary>
        /// A computed property named by an accessor (<c>() => Property</c>).
        /// </summary>
        protected ComputedProperty<T> ComputeProperty<T>(System.Linq.Expressions.Expression<Func<T>> property, Func<T> compute)
        {
            // Uses the same naming rule as the expression overload of CreateProperty: only the
            // outermost member name is taken, and a body that is not a member access makes the
            // cast throw.
            return ComputeProperty(((System.Linq.Expressions.MemberExpression)property.Body).Member.Name, compute);
        }

        protected ComputedProperty<T> ComputeProperty<T>(string name, Func<T> compute)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(compute, "compute");

            return ComputeProperty(name, compute, EqualityComparer<T>.Default.Equals);
        }

        protected ComputedProperty<T> ComputeProperty<T>(string name, Func<T> compute, Func<T, T, bool> equalityComparer)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(compute, "compute");
            Requires.NotNull(equalityComparer, "equalityComparer");

            // The property is registered first, so the handler that RegisterProperty attaches is
            // already in place when Recompute is called below.
            var p = ComputePropertyCore(name, compute, equalityComparer);
            RegisterProperty(p);
            p.Recompute();
            return p;
        }


        [EditorBrowsable(EditorBrowsableState.Never)]
        protected virtual ComputedProperty<T> ComputePropertyCore<T>(string name, Func<T> compute, Func<T, T, bool> equalityComparer)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(compute, "compute");
            Requires.NotNull(equalityComparer, "equalityComparer");

            return new ComputedProperty<T>(name, this, compute, equalityComparer);
        }


        /// <summary>
        /// Reuses name as the source name, so binding "Count" follows the property called "Count"
        /// on source.
        /// </summary>
        protected BoundProperty<T> BindProperty<T>(string name, ObservableObject source)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(source, "source");

            return BindProperty<T>(name, source, name, EqualityComparer<T>.Default.Equals);
        }

        protected BoundProperty<T> BindProperty<T>(string name, ObservableObject source, string sourceName)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(source, "source");
            Requires.NotNull(sourceName, "sourceName");

            return BindProperty<T>(name, source, sourceName, EqualityComparer<T>.Default.Equals);
        }

        protected BoundProperty<T> BindProperty<T>(string name, ObservableObject source, Func<T, T, bool> equalityComparer)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(source, "source");
            Requires.NotNull(equalityComparer, "equalityComparer");

            return BindProperty<T>(name, source, name, equalityComparer);
        }

        /// <summary>
        /// The source property is looked up before anything is created. An unknown name or a type
        /// mismatch therefore throws InvalidOperationException from GetProperty&lt;T&gt;, and no
        /// property is registered on this object.
        /// </summary>
        protected BoundProperty<T> BindProperty<T>(string name, ObservableObject source, string sourceName, Func<T, T, bool> equalityComparer)
        {
            Requires.NotNull(source, "source");
            Requires.NotNull(sourceName, "sourceName");
            Requires.NotNull(equalityComparer, "equalityComparer");

            // The source property's registered type must equal T exactly. For example, an
            // ObservableProperty<int> on source cannot be bound as BindProperty<long>.
            var sourceProp = source.GetProperty<T>(sourceName);
            var p = BindPropertyCore(name, sourceProp, equalityComparer);
            RegisterProperty(p);
            return p;
        }


        /// <summary>
        /// The new property is owned by this object and keeps a reference to the source's property
        /// object.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        protected virtual BoundProperty<T> BindPropertyCore<T>(string name, ObservablePropertyBase<T> sourceProp, Func<T, T, bool> equalityComparer)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(sourceProp, "sourceProp");
            Requires.NotNull(equalityComparer, "equalityComparer");
            
            return new BoundProperty<T>(name, this, equalityComparer, sourceProp);
        }


        /// <summary>
        /// Reads the same-named property of type TSource on source and produces a T through
        /// transform, for example an int Count turned into a string with c =&gt; c.ToString().
        /// </summary>
        protected TransformedProperty<TSource, T> TransformProperty<TSource, T>(string name, ObservableObject source, Func<TSource, T> transform)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(source, "source");
            Requires.NotNull(transform, "transform");

            return TransformProperty(name, source, transform, name, EqualityComparer<T>.Default.Equals);
        }

        protected TransformedProperty<TSource, T> TransformProperty<TSource, T>(string name, ObservableObject source, Func<TSource, T> transform, string sourceName)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(source, "source");
            Requires.NotNull(transform, "transform");
            Requires.NotNull(sourceName, "sourceName");

            return TransformProperty(name, source, transform, sourceName, EqualityComparer<T>.Default.Equals);
        }

        /// <summary>
        /// Only the parameter order differs from the previous overload (sourceName before
        /// transform). Both overloads end in the same lookup, core call and registration.
        /// </summary>
        protected TransformedProperty<TSource, T> TransformProperty<TSource, T>(string name, ObservableObject source, string sourceName, Func<TSource, T> transform)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(source, "source");
            Requires.NotNull(transform, "transform");
            Requires.NotNull(sourceName, "sourceName");

            return TransformProperty(name, source, sourceName, transform, EqualityComparer<T>.Default.Equals);
        }

        protected TransformedProperty<TSource, T> TransformProperty<TSource, T>(string name, ObservableObject source, Func<TSource, T> transform, Func<T, T, bool> equalityComparer)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(source, "source");
            Requires.NotNull(transform, "transform");
            Requires.NotNull(equalityComparer, "equalityComparer");

            return TransformProperty(name, source, transform, name, equalityComparer);
        }

        /// <summary>
        /// The lookup uses TSource, not T, so the source property's registered type must exactly
        /// equal the transform's input type.
        /// </summary>
        protected TransformedProperty<TSource, T> TransformProperty<TSource, T>(string name, ObservableObject source, Func<TSource, T> transform, string sourceName, Func<T, T, bool> equalityComparer)
        {
            Requires.NotNull(source, "source");
            Requires.NotNull(transform, "transform");
            Requires.NotNull(sourceName, "sourceName");
            Requires.NotNull(equalityComparer, "equalityComparer");

            var sourceProp = source.GetProperty<TSource>(sourceName);
            var p = TransformPropertyCore(name, sourceProp, transform, equalityComparer);
            RegisterProperty(p);
            return p;
        }

        /// <summary>
        /// Has the same body as the overload above; only the order of the parameters differs.
        /// </summary>
        protected TransformedProperty<TSource, T> TransformProperty<TSource, T>(string name, ObservableObject source, string sourceName, Func<TSource, T> transform, Func<T, T, bool> equalityComparer)
        {
            Requires.NotNull(source, "source");
            Requires.NotNull(sourceName, "sourceName");
            Requires.NotNull(transform, "transform");
            Requires.NotNull(equalityComparer, "equalityComparer");

            var sourceProp = source.GetProperty<TSource>(sourceName);
            var p = TransformPropertyCore(name, sourceProp, transform, equalityComparer);
            RegisterProperty(p);
            return p;
        }


        [EditorBrowsable(EditorBrowsableState.Never)]
        protected virtual TransformedProperty<TSource, T> TransformPropertyCore<TSource, T>(string name, ObservablePropertyBase<TSource> sourceProp, Func<TSource, T> transform, Func<T, T, bool> equalityComparer)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(sourceProp, "sourceProp");
            Requires.NotNull(transform, "transform");
            Requires.NotNull(equalityComparer, "equalityComparer");
            
            return new TransformedProperty<TSource, T>(name, this, equalityComparer, sourceProp, transform);
        }


        protected ObservableCollectionProperty<T> CreateCollection<T>(string name)
        {
            Requires.NotNull(name, "name");

            // default(IEnumerable<T>) is a typed null. It lets the compiler infer T for the
            // two-argument overload, which a bare null could not, and it passes null to the
            // collection as its initial content.
            return CreateCollection(name, default(IEnumerable<T>));
        }

        protected ObservableCollectionProperty<T> CreateCollection<T>(string name, IEnumerable<T> initialValue)
        {
            Requires.NotNull(name, "name");

            var p = CreateCollectionCore(name, initialValue);
            RegisterProperty(p);
            return p;
        }


        [EditorBrowsable(EditorBrowsableState.Never)]
        protected virtual ObservableCollectionProperty<T> CreateCollectionCore<T>(string name, IEnumerable<T> initialValue)
        {
            Requires.NotNull(name, "name");
            
            return new ObservableCollectionProperty<T>(name, this, initialValue);
        }


        protected ObservableListionaryProperty<K, V> CreateListionary<K, V>(string name)
        {
            Requires.NotNull(name, "name");

            // Passes a null dictionary as the initial value, typed as IDictionary<K, V> so that
            // the overload resolves.
            return CreateListionary<K, V>(name, default(IDictionary<K, V>));
        }

        protected ObservableListionaryProperty<K, V> CreateListionary<K, V>(string name, IDictionary<K, V> initalValue)
        {
            Requires.NotNull(name, "name");

            var p = CreateListionaryCore(name, initalValue);
            RegisterProperty(p);
            return p;
        }


        [EditorBrowsable(EditorBrowsableState.Never)]
        protected virtual ObservableListionaryProperty<K, V> CreateListionaryCore<K, V>(string name, IDictionary<K, V> initalValue)
        {
            Requires.NotNull(name, "name");
            
            return new ObservableListionaryProperty<K, V>(name, this, initalValue);
        }


        protected BoundCollectionProperty<T> BindCollection<T>(string name, ObservableObject source)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(source, "source");

            // Binds to the collection on source that has the same name.
            return BindCollection<T>(name, source, name);
        }

        protected BoundCollectionProperty<T> BindCollection<T>(string name, ObservableObject source, string sourceName)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(source, "source");
            Requires.NotNull(sourceName, "sourceName");

            // GetCollectionProperty accepts any registered property that is an
            // ObservableCollectionPropertyBase<T>, including derived types. GetProperty<T> instead
            // requires an exact type match.
            var sourceProp = source.GetCollectionProperty<T>(sourceName);
            var p = BindCollectionCore(name, sourceProp);
            RegisterProperty(p);
            return p;
        }


        [EditorBrowsable(EditorBrowsableState.Never)]
        protected virtual BoundCollectionProperty<T> BindCollectionCore<T>(string name, ObservableCollectionPropertyBase<T> sourceProp)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(sourceProp, "sourceProp");
            
            return new BoundCollectionProperty<T>(name, this, sourceProp);
        }


        /// <summary>
        /// Pairs a source collection of TSource with a transform to T; the source name defaults to
        /// name.
        /// </summary>
        protected TransformedCollectionProperty<TSource, T> TransformCollection<TSource, T>(string name, ObservableObject source, Func<TSource, T> transform)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(source, "source");
            Requires.NotNull(transform, "transform");

            return TransformCollection(name, source, transform, name);
        }

        protected TransformedCollectionProperty<TSource, T> TransformCollection<TSource, T>(string name, ObservableObject source, Func<TSource, T> transform, string sourceName)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(source, "source");
            Requires.NotNull(transform, "transform");
            Requires.NotNull(sourceName, "sourceName");

            var sourceProp = source.GetCollectionProperty<TSource>(sourceName);
            var p = TransformCollectionCore(name, sourceProp, transform);
            RegisterProperty(p);
            return p;
        }

        /// <summary>
        /// Has the same body as the overload above; only the parameter order differs.
        /// </summary>
        protected TransformedCollectionProperty<TSource, T> TransformCollection<TSource, T>(string name, ObservableObject source, string sourceName, Func<TSource, T> transform)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(source, "source");
            Requires.NotNull(transform, "transform");
            Requires.NotNull(sourceName, "sourceName");

            var sourceProp = source.GetCollectionProperty<TSource>(sourceName);
            var p = TransformCollectionCore(name, sourceProp, transform);
            RegisterProperty(p);
            return p;
        }


        [EditorBrowsable(EditorBrowsableState.Never)]
        protected virtual TransformedCollectionProperty<TSource, T> TransformCollectionCore<TSource, T>(string name, ObservableCollectionPropertyBase<TSource> sourceProp, Func<TSource, T> transform)
        {
            Requires.NotNull(name, "name");
            Requires.NotNull(sourceProp, "sourceProp");
            Requires.NotNull(transform, "transform");
            
            return new TransformedCollectionProperty<TSource, T>(name, this, sourceProp, transform);
        }


        /// <summary>
        /// The plain lookup shared by the typed getters. An unknown name throws
        /// InvalidOperationException rather than returning null, so callers need no null check.
        /// </summary>
        internal ObservablePropertyBase GetProperty(string name)
        {
            Requires.NotNull(name, "name");
            
            ObservablePropertyBase p;
            if (!_Properties.TryGetValue(name, out p))
            {
                throw new InvalidOperationException("Property '" + name + "' is not registered");
            }
            return p;
        }

        internal ObservablePropertyBase<T> GetProperty<T>(string name)
        {
            Requires.NotNull(name, "name");

            var p = GetProperty(name);
            // The property's Type is compared for equality with typeof(T), so there is no
            // variance. A property created as ObservableProperty<string> fails
            // GetProperty<object>.
            if (p.Type != typeof(T))
            {
                throw new InvalidOperationException("Property is registered, but is the wrong type");
            }
            return (ObservablePropertyBase<T>)p;
        }

        internal ObservableCollectionPropertyBase<T> GetCollectionProperty<T>(string name)
        {
            Requires.NotNull(name, "name");

            var p = GetProperty(name);
            // Uses an is-test, so a derived collection property type passes. A non-collection
            // property with the same name throws.
            if (!(p is ObservableCollectionPropertyBase<T>))
            {
                throw new InvalidOperationException("Property is registered, but is the wrong type");
            }
            return (ObservableCollectionPropertyBase<T>)p;
        }


        /// <summary>
        /// The order of steps matters. The duplicate check comes first, so a rejected property is
        /// never initialized or subscribed. Initialization and the change subscription are both set
        /// up before the property becomes visible to lookups by name.
        /// </summary>
        private void RegisterProperty<T>(ObservablePropertyBase<T> p)
        {
            Requires.NotNull(p, "p");

            if (_Properties.ContainsKey(p.Name))
            {
                throw new InvalidOperationException(string.Format("Property {0} is already registered", p.Name));
            }

            // The guard means the type name is formatted only when debug logging is enabled. The
            // doubled braces print literal braces around the owner's text, followed by a line such
            // as Registering property "Count" (ObservableProperty<Int32>).
            if (Log.IsDebugEnabled)
            {
                Log.DebugFormat("{{{0}}}: Registering property \"{1}\" ({2})", this, p.Name, FormatTypeName(p.GetType()));
            }

            // The returned task is not awaited here. Callers wait through EnsureInitializedAsync,
            // which reads the task or the flag that the property keeps itself.
            p.InitializeAsync();
            // The property raises this typed event with itself as sender after each SetValue that
            // changes the value. The cast therefore yields the property, and its Name is passed to
            // the owner's OnPropertyChanged.
            p.ValueChanged += (s, e) => OnPropertyChanged(((ObservablePropertyBase)s).Name);
            _Properties[p.Name] = p;
        }


        /// <summary>
        /// Builds a readable type name for the debug log, without namespaces and with generic
        /// arguments spelled out.
        /// </summary>
        private static string FormatTypeName(Type t)
        {
            if (t == null)
            {
                return string.Empty;
            }
            // Arrays recurse on the element type, so int[] gives "Int32[]" and int[][] gives
            // "Int32[][]".
            if (t.IsArray)
            {
                return FormatTypeName(t.GetElementType()) + "[]";
            }
            // Handles a constructed generic by formatting its definition and then each argument
            // recursively. For example, Dictionary<string, List<int>> becomes "Dictionary<String,
            // List<Int32>>".
            if (t.IsGenericType && !t.IsGenericTypeDefinition)
            {
                var b = new StringBuilder();
                b.Append(FormatTypeName(t.GetGenericTypeDefinition()));
                b.Append("<");
                b.Append(string.Join(", ", t.GetGenericArguments().Select(g => FormatTypeName(g)).ToArray()));
                b.Append(">");
                return b.ToString();
            }
            // Strips the backtick arity suffix from a definition's name, so "List`1" becomes
            // "List".
            if (t.IsGenericTypeDefinition && t.Name.Contains("`"))
            {
                return t.Name.Substring(0, t.Name.IndexOf("`"));
            }
            // Any other type uses its short Name, so System.String gives "String".
            return t.Name;
        }
    }
}
