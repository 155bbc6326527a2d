using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using BelreVo.Interop.MelsaTor;
using BelreVo.Platform.Xml;

namespace BelreVo.Platform.ApplicationInterface
{
	public interface IApplicationState : IDisposable
	{
		/// <summary>
		/// Returns false when the key is absent; value is meaningful only on true.
		/// </summary>
		bool Read( string key, out object value );

		/// <summary>
		/// Typed variant of Read; same contract, returning false when the key is absent.
		/// </summary>
		bool Read<T>( string key, out T value );

		void Write( string key, object value );

		void Close();
	}

	/// <summary>
	/// <para>
	/// Represents the underlying storage layer of an @r(ITopLevelComponent) object. All components interact
	/// with this object as defined by the <see cref="IApplicationState" /> interface. In addition, the
	/// implementation allows for structured retrievable such the component does not have to worry about
	/// the maintenance of the information as it relates to the entire composite application.
	/// </para>
	/// <para>
	/// The object exposes two main views of the underlying component storage that the host application maintains.
	/// </para>
	/// <list type="bullet">
	/// <item>
	///     <description>
	///     <i>MutableProperties</i> represents any data that the component writes into the state. When a composite applciation is
	///     reloaded, this data is re-used in the hosted component.
	///     </description>
	/// </item>
	/// <item>
	///     <description>
	///     <i>NavigationMatchProperties</i> hosts and varied set of properties maintained by the host application. These properties
	///     can be used to understand where a component exists in a larger component hierarchy.
	///     </description>
	/// </item>
	/// </list>
	/// <para>
	/// The separation meaning is not trivial to understand due to the opaque nature of the host-component
	/// relationship. The main goal has been to provide useful information to components without important their
	/// full component hierarchy.
	/// </para>
	/// <para>
	/// As an example, consider the case of a Category component that hosts tab items. The host
	/// may need to different configurations of the same component at different levels of the component
	/// hierarchy. Consider a typical financial application that hosts a number of tabs each of which have
	/// a number of nested components. Each time a tab is created, the host may need to set quoting sources
	/// for the instrument being displayed. These are not learned from the user, and therefore are not
	/// included in the component state. Elsewhere in the application, the host needs to reset theses
	/// pricing sources. Because the source is the same, the state is the same and it is impossible to
	/// distinguish between the two cases. Instead, the component not only has component state, but also
	/// matching properties that can be used to distinguish between different types of components. So the
	/// component may be saving information such as {#CallType = Create, $Source = Host}. The host
	/// component would save state to {#CallType = Reset, $Source = Host}, and this new state would
	/// override the old state.
	/// </para>
	/// <para>
	/// This is a simple, constructed case, but it explains the overall approach. The host component has
	/// numerous mechanism that it uses to save state as well. The Component has a simple contract that
	/// it uses to save state. In addition, property matches are treated differently than properties contained
	/// in the <see cref="IApplicationState"/> object itself. Property matches are meant to be robust against
	/// changes to the underlying host-component relationship. As an example, consider the addition of non-trivial nesting
	/// such as the inclusion of new Category components or new Tab components. Matching properties continue to work
	/// because they are not dependant on explicit component hierarchy. In the second example, consider an update to the
	/// host component. If the matching properties or the update are designed carefully, the matching properties should continue
	/// to work even with a change in how they are implemented.
	/// </para>
	/// <para>
	/// Depending on how the component is hosted, writing directly into the state (either the Mutable or Navigation objects),
	/// can have unpredictable results. In the simplest case where a component directly serializes and deserializes data from
	/// its state object, there are no issues. Likewise, even if setting properties to the matching property state provided
	/// by the host, things will work correctly. In certain cases, the host may have complex behavior that cannot be modeled
	/// in this way (such as explicit table state). Use of the built-in components in combination with components written
	/// to save their state in a simple form, should provide a very good experience to the user.
	/// </para>
	/// <para>
	/// Note that the component and its host should be written very carefully. The aggregate component implementation should provide
	/// the best explicit experience to the user when restoring a component. In cases where this is not possible, the host component
	/// is allowed to back-off and not respect the complete relationship of the component to its host.
	/// </para>
	/// </summary>
	[SuppressMessage( "Microsoft.Design", "CA1010:CollectionsShouldImplementGenericInterface" )]
	public interface ITopLevelApplicationState : IApplicationStateEnumerable, IDictionary<string, object>
	{
		/// <summary>
		/// <para>
		/// The main entry point that the component uses to maintain its state. The properties that are kept
		/// in this object should represent those properties that are direct descendent memorizations of the component.
		/// </para>
		/// <para>
		/// The should be relatively simple information about the component. It should not be aggregate information
		/// that is kept elsewhere such as the national market system where the component is installed or the
		/// global view or type of component. The one exception is instrument information that may be set programmatically by
		/// the host component and that is not recorded in the component via user behavior.
		/// </para>
		/// </summary>
		ApplicationStateDescriptorNode MutableProperties { get; set; }

		/// <summary>
		/// <para>
		/// The entry into the part of the component store that is read-only to a component. The described data properties
		/// are managed by an external driver and is provided to the component to allow it to better understand where it
		/// might currently be in the application.
		/// </para>
		/// <para>
		/// The host component will assume that the properties in the tree may change at any time. Therefore, must be aware
		/// of their use. For example, the host component will not assume that simple equality amongst the
		/// property names in the retrieved state object implies match for dictionary content.
		/// </para>
		/// </summary>
		ApplicationStateDescriptorNode NavigationMatchProperties { get; set; }
	}
}
