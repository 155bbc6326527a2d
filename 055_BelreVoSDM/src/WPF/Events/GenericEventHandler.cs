namespace BelreVo.SDM.WPF.Events
{
    /// <summary>
    /// Method that will handle an generic event with event arguments of type <see cref="TParameter"/>.
    /// </summary>
    /// <typeparam name="TParameter">Type of the event parameter. For instance if the event parameters were <see cref="System.EventArgs"/> one would declare the event as type <see cref="GenericEventHandler{EventArgs}"/>.</typeparam>
    /// <remarks>
    /// This member handler provides a more concise event handling if the event parameters do not provide any additional information about the event.
    /// For instance in international localization message broker scenarios events are just event notifications without any additional data.
    /// </remarks>
    /// <seealso cref="GenericEventHandler{TSender,TParameter}"/>
    public delegate void GenericEventHandler<in TParameter>(TParameter eventArgs);

    /// <summary>
    /// Represents the method that will handle an event of type <see cref="TParameter"/> when an
    /// event is raised. 
    /// </summary>
    /// <typeparam name="TSender">Type of the event sender.</typeparam>
    /// <typeparam name="TParameter">Type of the event parameter.</typeparam>
    /// <param name="sender">The source of the event.</param>
    /// <param name="parameter">A that contains the event data.</param>
    /// <remarks>
    /// This member handler provides a more concise event handling if the event parameters do not provide any additional information about the event.
    /// For instance in international localization message broker scenarios events are just event notifications without any additional data.
    /// </remarks>
    /// <seealso cref="GenericEventHandler{T}"/>
    public delegate void GenericEventHandler<in TSender, in TParameter>(TSender sender, TParameter parameter);
}
