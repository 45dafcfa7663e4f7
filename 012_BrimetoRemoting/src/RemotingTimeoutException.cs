/*
 * Remoting exception for timeouts. Every constructor, including the serialization one, forwards to
 * RemotingException, and GetObjectData adds no fields of its own, so nothing beyond the base data
 * is serialized.
 */
using System;
using System.Runtime.Serialization;

namespace Brimeto.Remoting
{
	[Serializable]
	public class RemotingTimeoutException : RemotingException
	{
		public RemotingTimeoutException(string message)
			: base(message)
		{
		}

		public RemotingTimeoutException(string message, Exception innerException)
			: base(message, innerException)
		{
		}

		protected RemotingTimeoutException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
		}

		public override void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			base.GetObjectData(info, context);
		}
	}
}
