using System.Collections.Generic;

namespace ScriptBuilder.ComponentLibrary
{
	/// <summary>
	/// Contract that a component library follows.  Provides access to the components in the component
	/// library.
	/// </summary>
	public interface IComponentLibrary
	{
		/// <summary>
		/// Gets the component infos in the component library.
		/// </summary>
		/// <returns>The component infos in the component library.</returns>
		ICollection<ComponentInfo> GetComponents();
	}
}
