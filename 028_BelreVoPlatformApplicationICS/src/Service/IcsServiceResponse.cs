/*
 * Base for every service reply: a status and message read from XML, plus an Exception that is
 * never serialized.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
	public abstract class IcsServiceResponse
	{
		[XmlElement]
		public IcsServiceStatus Status { get; set; }

		[XmlElement]
		public string Message { get; set; }

		[XmlIgnore]
		public Exception Exception { get; set; }

		public virtual bool IsValid()
		{
			return true;
		}
	}
}
