using BelreVo.Platform.Application.ICS.Model.Property;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// Represents a boilerplate Proxy to a SeriesFdsChartProperty.
    /// </summary>
    public class SeriesFdsChartPropertyProxy
        : FdsChartPropertyProxy
    {
        /// <summary>
        /// The only way Name changes for series properties, since the bound-name handler is
        /// overridden to do nothing.
        /// </summary>
        internal void SetUndecoratedName( string newName )
        {
            Name = newName;
        }

        #region Ruh roh

        public SeriesFdsChartPropertyProxy( SeriesFdsChartProperty property, ICoordinator coordinator, IProxyFactory proxyFactory )
            : base( property, coordinator, proxyFactory )
        {
        }

        /// <summary>
        /// Intentionally empty: model name changes must not overwrite the undecorated Name held by
        /// this proxy.
        /// </summary>
        protected override void OnBoundNamePropChange( object sender, Core.ValueChangedEventArgs<string> args )
        {
            // NOP
        }

        #endregion

        /// <summary>
        /// Get the undecorated name from the backing model object.
        /// </summary>
        /// <remarks>
        /// <para>This function doesn't actually set the undecorated name on the Model or the proxy.  This allows callers
        /// to retrieve the most up to date (and correct) backing name for this property.</para>
        /// </remarks>
        /// <returns>The undecorated name of the Model object.</returns>
        internal string RefetchUndecoratedName()
        {
            // Reads the model object directly, so the caller must be on the model thread; this
            // check enforces that.
            this.Coordinator.VerifyModelAccess();

            return _property.Name;
        }
    }
}
