/*
 * Carries one parameter together with its controller before and after a change; the registry
 * raises one such event for each affected parameter.
 */
namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    using System;
    using System.Diagnostics.Contracts;

    public class ParameterControllerChangedEventArgs : EventArgs
    {
        readonly ApplicationParameter _parameter;
        readonly IParameterController _oldController;
        readonly IParameterController _newController;

        public ApplicationParameter Parameter
        {
            get { return _parameter; }
        }

        public IParameterController OldController
        {
            get { return _oldController; }
        }

        public IParameterController NewController
        {
            get { return _newController; }
        }

        public ParameterControllerChangedEventArgs(ApplicationParameter parameter, IParameterController oldController, IParameterController newController)
        {
            Contract.Requires(parameter != null);
            // At least one side must be non-null. A null OldController means a controller was
            // assigned where none existed, and a null NewController means the controller was
            // cleared.
            Contract.Requires(oldController != null || newController != null);

            _parameter = parameter;
            _oldController = oldController;
            _newController = newController;
        }
    }
}
