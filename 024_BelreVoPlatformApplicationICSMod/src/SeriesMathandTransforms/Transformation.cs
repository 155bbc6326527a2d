/*
 * Base transformation whose Name and ParameterMap only this class and its subclasses can set. They
 * are filled either by a subclass constructor, as in PlotModeTransformation, or from a
 * SeriesTransformationSerializationProxy.
 */
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms.Serialization;

#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms
{
    public class Transformation : ITransformable
    {
        /// <summary>
        /// Leaves Name and ParameterMap null until a subclass sets them.
        /// </summary>
        public Transformation()
        {
        }

        public Transformation(SeriesTransformationSerializationProxy serializationProxy)
        {
            Contract.Requires(serializationProxy != null);
            ParameterMap = new ParameterMap(serializationProxy.ParameterMap);
            Name = serializationProxy.Name;
        }

        public string Name { get; protected set; }
        public ParameterMap ParameterMap { get; protected set; }
    }
}
