using System;
using System.Runtime.Serialization;

namespace Brimeto.Remoting
{
	/// <summary>
	/// Base of the remoting errors (RemotingTimeoutException derives from it).
	/// </summary>
	[Serializable]
	public class RemotingException : Exception
	{
		public RemotingException(string message) : base(message) { }

		public RemotingException(string message, Exception innerException) : base(message, innerException) { }

		protected RemotingException(SerializationInfo info, StreamingContext context) : base(info, context) { }
	}

	/// <summary>
	/// A pipe or connection failure (broken pipe, service not found).
	/// </summary>
	[Serializable]
	public class RemotingIOException : RemotingException
	{
		public RemotingIOException(string message) : base(message) { }

		public RemotingIOException(string message, Exception innerException) : base(message, innerException) { }

		protected RemotingIOException(SerializationInfo info, StreamingContext context) : base(info, context) { }
	}
}
