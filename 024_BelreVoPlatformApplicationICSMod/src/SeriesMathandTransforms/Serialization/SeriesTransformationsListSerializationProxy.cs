/*
 * JSON wrapper holding a list of proxies, one per series transformation, built in the source
 * list's order. Only the annotated Transformations property is serialized.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using JetBrains.Annotations;
using log4net;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms.Serialization {
	[JsonObject(MemberSerialization.OptIn)]
	public class SeriesTransformationsListSerializationProxy {
		[JsonProperty("Transformations")]
		public List<SeriesTransformationSerializationProxy> Transformations { get; private set; }

		/// <summary>
		/// Private constructor the serializer uses to create an instance before filling
		/// Transformations.
		/// </summary>
		[JsonConstructor]
		private SeriesTransformationsListSerializationProxy() { }

		public SeriesTransformationsListSerializationProxy([NotNull] IReadOnlySeriesTransformationsList transformations) {
			Contract.Requires(transformations != null);
			var transformationProxies = new List<SeriesTransformationSerializationProxy>();
			// Each transformation gets its own proxy, and the source order is kept in the list.
			foreach (var transformation in transformations.Transformations) {
				transformationProxies.Add(new SeriesTransformationSerializationProxy(transformation));
			}

			Transformations = transformationProxies;
		}
	}
}
