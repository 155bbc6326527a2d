/*
 * Exception raised when a factory cannot build a topic; the static helpers only format the
 * message, naming the factory and either the topic name or the field data type.
 */
using System;

namespace RtdServer
{
	public class FormulaConstructException : Exception
	{
		public FormulaConstructException(string message) : base(message) { }

		public static FormulaConstructException CreateUnhandledTopicException(string factoryName, string topicName)
		{
			return new FormulaConstructException(String.Format("Factory {0} cannot construct topic {1}.", factoryName, topicName));
		}

		public static FormulaConstructException CreateUnhandledTopicTypeException(string factoryName, Constants.FieldDataType type)
		{
			return new FormulaConstructException(String.Format("Factory {0} cannot construct topics of type {1}.", factoryName, type));
		}

	}
}
