/*
 * Defines the wire format of the remoting stack's control messages as pairs of static Serialize
 * and Deserialize methods, one nested class per message. Each pair writes and reads the same
 * fields in the same order on an IRemoteConnection, so the two sides stay in step only while that
 * order is kept whenever a field is added. Response messages end with an exception slot: the
 * sender writes null on success, and the reader rethrows a non-null one wrapped in
 * TargetInvocationException after the payload has been read.
 */
using System;
using System.Reflection;

namespace Brimeto.Remoting.Channels
{
		/// <summary>Framework messages that are exchanged between our remoting internal stack</summary>
		public static class Messages
		{

				public static class CreateInstanceRequest
				{
						public static void Serialize( IRemoteConnection c, string serviceName )
						{
								c.Serialize( serviceName );
						}

						public static void Deserialize( IRemoteConnection c, out string serviceName )
						{
								c.Deserialize( out serviceName );
						}
				}

				public static class CreateInstanceResponse
				{
						public static void Serialize( IRemoteConnection c, RemoteObjectId objectId, Exception exception = null )
						{
								c.Serialize( objectId );
								// The exception is written even when it is null, so the reader can
								// always read exactly one more field.
								c.Serialize( exception );
						}

						public static void Deserialize( IRemoteConnection c, out RemoteObjectId objectId )
						{
								c.Deserialize( out objectId );
								// Read after the object id; the out parameter is already assigned
								// by the time the wrapped exception is thrown.
								c.Deserialize( out Exception remoteException );
								if ( remoteException != null )
								{
										throw new TargetInvocationException( remoteException );
								}
						}
				}

				public static class DecrementRefCountCommand
				{
						public static void Serialize( IRemoteConnection c, RemoteObjectId objectId )
						{
								c.Serialize( objectId );
						}

						public static void Deserialize( IRemoteConnection c, out RemoteObjectId objectId )
						{
								c.Deserialize( out objectId );
						}
				}

				public static class IncrementRefCountCommand
				{
						public static void Serialize( IRemoteConnection c, RemoteObjectId objectId )
						{
								c.Serialize( objectId );
						}

						public static void Deserialize( IRemoteConnection c, out RemoteObjectId objectId )
						{
								c.Deserialize( out objectId );
						}
				}

				public static class InvokeMemberRequest
				{
						public static void SerializeHeader( IRemoteConnection c, RemoteObjectId targetObject, int memberToken, string signature )
						{
								c.Serialize( targetObject );
								c.Serialize( memberToken );
								// A nonzero token identifies the member by itself, so the
								// signature is sent only when the token is 0 and null is written
								// otherwise; the reader still reads a string slot in both cases.
								c.Serialize( memberToken == 0 ? signature : null );
						}

						public static void DeserializeHeader( IRemoteConnection c, out RemoteObjectId targetObject, out int memberToken, out string signature )
						{
								c.Deserialize( out targetObject );
								c.Deserialize( out memberToken );
								c.Deserialize( out signature );
						}
				}

				public static class InvokeMemberResponse
				{
						public static void SerializeHeader( IRemoteConnection c, int memberToken, Exception exception = null )
						{
								c.Serialize( memberToken );
								c.Serialize( exception );
						}

						// the actual collection of good results has to be deserialized later by the caller after this
						// valid return has been received.
						public static void DeserializeHeader( IRemoteConnection c, out int memberToken )
						{
								// Same header layout as SerializeHeader writes: token first, then
								// the exception slot.
								c.Deserialize( out memberToken );
								c.Deserialize( out Exception remoteException );
								if ( remoteException != null )
								{
										throw new TargetInvocationException( remoteException );
								}
						}
				}

				public static class ReserveChannelRequest
				{
						/// <summary>
						/// Carries no fields; the message type alone makes the request.
						/// </summary>
						public static void Serialize( IRemoteConnection c )
						{

						}

						public static void Deserialize( IRemoteConnection c )
						{

						}
				}

				public static class ReserveChannelResponse
				{
						public static void Serialize( IRemoteConnection c, string channelName, Exception exception = null )
						{
								c.Serialize( channelName );
								c.Serialize( exception );
						}

						public static void Deserialize( IRemoteConnection c, out string channelName )
						{
								c.Deserialize( out channelName );
								// A failed reservation surfaces on the requesting side as a
								// TargetInvocationException around the remote error.
								c.Deserialize( out Exception remoteException );
								if ( remoteException != null )
								{
										throw new TargetInvocationException( remoteException );
								}
						}
				}

				public static class ReleaseChannelCommand
				{
						public static void Serialize( IRemoteConnection c, string channelName )
						{
								c.Serialize( channelName );
						}

						public static void Deserialize( IRemoteConnection c, out string channelName )
						{
								c.Deserialize( out channelName );
						}
				}
		}
}
