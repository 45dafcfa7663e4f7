/*
 * Client-side proxy that also acts as a local host, so a remote object can raise events back into
 * it. Each event key keeps a multicast delegate in EventInfos, guarded by a lock on that
 * dictionary. The first local subscriber to a key publishes this proxy as a private host and sends
 * one InvokeMember command carrying a RemotingEventDelegate built from HostId and the key. The
 * last unsubscriber sends the matching command and then unpublishes. Incoming host calls go to
 * InvokePrivateMemberCore, which a derived class overrides.
 */
using System;
using System.Diagnostics;
using Brimeto.Remoting.Channels.Messages;
using Brimeto.Remoting.Collections;

namespace Brimeto.Remoting.Proxies
{
	[DebuggerDisplay("{DebuggerDisplay,nq}")]
	public class EventRemotingProxy : RemotingProxy, IRemotingHost
	{
		private static readonly Func<int, EventInfo> EventInfoValueFactory = _ => new EventInfo();

		public new static class MemberNames
		{
			public static readonly string AddEventHandler = "AddEventHandler";
			public static readonly string RemoveEventHandler = "RemoveEventHandler";
			public static readonly string GetEventHandler = "GetEventHandler";
			public static readonly string InvokePrivateMemberCore = nameof(InvokePrivateMemberCore);
		}

		/// <summary>
		/// Lazy&lt;T&gt; created with its default constructor is thread-safe, so every thread locks
		/// the same dictionary instance.
		/// </summary>
		private Lazy<SinglyLinkedDictionary<int, EventInfo>> LazyEventInfos { get; } = new Lazy<SinglyLinkedDictionary<int, EventInfo>>();

		private RemoteObjectId HostId { get; } = RemoteObjectId.Create();

		public EventRemotingProxy(RemotingProxySetup setup)
			: base(setup)
		{
		}

		private SinglyLinkedDictionary<int, EventInfo> EventInfos => LazyEventInfos.Value;

		RemoteObjectId IRemotingHost.ObjectId => HostId;

		object IRemotingHost.RealObject => null;

		private string DebuggerDisplay => $"{nameof(EventRemotingProxy)} {ObjectId}, {TypeName}, {Service.ChannelName}";

		/// <summary>
		/// memberToken is passed by ref and overwritten with the token from the response, so a
		/// caller holding it in a field reuses the resolved token on later calls. Adding the same
		/// delegate twice keeps two entries in the multicast, and only the very first add reaches
		/// the remote side.
		/// </summary>
		protected void AddEventHandler(int key, Delegate value, string signature, ref int memberToken)
		{
			lock (EventInfos)
			{
				EventInfos.GetOrAdd(key, EventInfoValueFactory).AddHandler(value, out var isFirst);
				if (isFirst)
				{
					Service.PublishPrivateHost(this);

					var remoteHandler = GetEventHandlerDelegate(key);
					using var command = NewCommand(Channels.CommandType.InvokeMember);
					InvokeMemberRequest.SerializeHeader(command, ObjectId, memberToken, signature);
					command.Serialize(remoteHandler);
					InvokeMemberResponse.DeserializeHeader(command, out memberToken);
				}
			}
		}

		protected void RemoveEventHandler(int key, Delegate value, string signature, ref int memberToken)
		{
			lock (EventInfos)
			{
				if (!EventInfos.TryGetValue(key, out var eventInfo))
				{
					return;
				}

				// Delegate.Remove drops the last matching occurrence; isLast is true only when
				// nothing is left, and an unknown delegate leaves the handler unchanged.
				eventInfo.RemoveHandler(value, out var isLast);

				if (isLast)
				{
					var remoteHandler = GetEventHandlerDelegate(key);
					using (var command = NewCommand(Channels.CommandType.InvokeMember))
					{
						InvokeMemberRequest.SerializeHeader(command, ObjectId, memberToken, signature);
						command.Serialize(remoteHandler);
						InvokeMemberResponse.DeserializeHeader(command, out memberToken);
					}

					Service.UnpublishPrivateHost(this);
				}
			}
		}

		protected Delegate GetEventHandler(int key)
		{
			lock (EventInfos)
			{
				return EventInfos.TryGetValue(key, out var eventInfo)
					? eventInfo.Handler
					: null;
			}
		}

		/// <summary>
		/// A new instance is built on every call, so the remove command sends a fresh delegate
		/// carrying the same host id and key as the add.
		/// </summary>
		private RemotingEventDelegate GetEventHandlerDelegate(int id)
		{
			return new RemotingEventDelegate((Channels.IClientChannel)null, HostId, id);
		}

		void IRemotingHost.InvokeMember(IRemoteConnection c, int memberToken)
		{
			InvokePrivateMemberCore(c, memberToken);
		}

		int IRemotingHost.ResolveMemberToken(string signature)
		{
			throw new NotSupportedException();
		}

		protected virtual void InvokePrivateMemberCore(IRemoteConnection c, int memberToken)
		{
			throw new InvalidOperationException($"Target member not found (MemberToken = {memberToken}).");
		}

		public sealed class EventInfo
		{
			public Delegate Handler { get; set; }

			public void AddHandler(Delegate handler, out bool isFirst)
			{
				isFirst = Handler == null;
				Handler = Delegate.Combine(Handler, handler);
			}

			public void RemoveHandler(Delegate handler, out bool isLast)
			{
				if (Handler == null)
				{
					isLast = false;
					return;
				}

				Handler = Delegate.Remove(Handler, handler);
				isLast = Handler == null;
			}
		}
	}
}
