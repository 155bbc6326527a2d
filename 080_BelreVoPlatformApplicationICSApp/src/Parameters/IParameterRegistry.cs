namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    using System;

    /// <summary>
    /// The members of ParameterRegistry that its callers use through the service; ParameterRegistry implements it.
    /// </summary>
    public interface IParameterRegistry
    {
        event EventHandler<ParameterControllerChangedEventArgs> ParameterControllerChanged;
        void Register(ApplicationParameter parameter);
        IParameterController GetController(ApplicationParameter parameter);
        void SetController(ParameterIdentifier parameter, IParameterController controller);
        void ClearController(ParameterIdentifier parameter);
    }
}
