/*
 * Server-side base class that dispatches remote calls to a real object and keeps remote event
 * subscribers for each event id. Member tokens are 1-based positions in the derived class's
 * Signatures array, and InvokeMember hands them to InvokeMemberCore. Event handler sets are arrays
 * in a concurrent dictionary, replaced through TryUpdate retry loops so concurrent adds and
 * removes never lose an update. Because TryUpdate compares arrays by reference, a stored array
 * must not be modified in place.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using Brimeto.Remoting.Channels;
using Brimeto.Remoting.Channels.Messages;

namespace Brimeto.Remoting.Proxies
{
	/// <summary>
	/// Represents the remote objects that live in the remoting host (service).
	/// </summary>
	[DebuggerDisplay("{DebuggerDisplay,nq}")]
	public abstract class RemotingHost : IRemotingHost
	{
		public new static class MemberNames
		{
			public static readonly string AddEventHandler = "AddEventHandler";
			public static readonly string RemoveEventHandler = "RemoveEventHandler";
			public static readonly string GetEventHandlers = "GetEventHandlers";
		}

		protected abstract string[] Signatures { get; }

		private Lazy<ConcurrentDictionary<int, RemotingEventDelegate[]>> LazyEventHandlers = new Lazy<ConcurrentDictionary<int, RemotingEventDelegate[]>>();

		public RemotingHost(RemotingHostSetup setup)
		{
			Setup = setup;
		}

		public RemotingHostSetup Setup { get; }

		public IRemotingCore Service => Setup.Service;

		public RemoteObjectId ObjectId => Setup.ObjectId;

		public object RealObject => Setup.Instance;

		private ConcurrentDictionary<int, RemotingEventDelegate[]> EventHandlers => LazyEventHandlers.Value;

		private string DebuggerDisplay => $"{nameof(RemotingHost)} {ObjectId}, {RealObject.GetType().FullName}, {Service.ChannelName}";

		public void InvokeMember(IRemoteConnection c, int memberToken)
		{
			InvokeMemberCore(c, memberToken);
		}

		protected abstract void InvokeMemberCore(IRemoteConnection c, int memberToken);

		/// <summary>
		/// Example: with Signatures ["A", "B"], "B" is at index 1 and resolves to token 2, so a
		/// valid token is never 0.
		/// </summary>
		public int ResolveMemberToken(string signature)
		{
			var tokenIndex = Array.IndexOf(Signatures, signature);
			if (tokenIndex < 0)
			{
				throw new InvalidOperationException("Target method not found: " + signature);
			}

			return tokenIndex + 1;
		}

		protected void AddEventHandler(int eventHandlerId, RemotingEventDelegate remoteHandler, out bool isFirst)
		{
			RemotingEventDelegate[] existingHandlers;
			RemotingEventDelegate[] updatedHandlers;
			do
			{
				// When the id is missing, existingHandlers stays null and a null entry is added,
				// so the TryUpdate below compares against null and succeeds only if no other
				// thread filled the slot first.
				if (!EventHandlers.TryGetValue(eventHandlerId, out existingHandlers))
				{
					EventHandlers.TryAdd(eventHandlerId, null);
				}

				updatedHandlers = CombineHandlers(existingHandlers, remoteHandler);
				// Adding a handler already present returns the same array, so isFirst is true only
				// when the set was empty before this add.
				isFirst = updatedHandlers.Length == 1 && updatedHandlers != existingHandlers;
			}
			while (!EventHandlers.TryUpdate(eventHandlerId, updatedHandlers, existingHandlers));
		}

		protected void RemoveEventHandler(int eventHandlerId, RemotingEventDelegate remoteHandler, out bool isLast)
		{
			RemotingEventDelegate[] existingHandlers;
			RemotingEventDelegate[] updatedHandlers;
			RemotingEventDelegate removedHandler;
			do
			{
				if (!EventHandlers.TryGetValue(eventHandlerId, out existingHandlers))
				{
					isLast = false;
					return;
				}

				// isLast is true only when the removed handler was the sole entry; an unknown
				// handler leaves the array as it is and isLast false.
				updatedHandlers = RemoveHandler(existingHandlers, remoteHandler, out removedHandler);
				isLast = updatedHandlers == null;
			}
			while (!EventHandlers.TryUpdate(eventHandlerId, updatedHandlers, existingHandlers));
			// Disposal waits until the swap has succeeded, so a retried loop never disposes a
			// handler twice or disposes one that stayed in the set.
			removedHandler?.Dispose();
		}

		public RemotingEventDelegate[] GetEventHandlers(int eventHandlerId)
		{
			return EventHandlers.TryGetValue(eventHandlerId, out var handlers)
				? handlers
				: Array.Empty<RemotingEventDelegate>();
		}

		/// <summary>
		/// Handlers are compared with ==, so a duplicate returns the original array unchanged;
		/// otherwise a copy one element longer is made with the new handler at the end.
		/// </summary>
		private static RemotingEventDelegate[] CombineHandlers(RemotingEventDelegate[] existingHandlers, RemotingEventDelegate handler)
		{
			if (existingHandlers == null)
			{
				return new RemotingEventDelegate[] { handler };
			}

			for (var i = 0; i < existingHandlers.Length; i++)
			{
				if (existingHandlers[i] == handler)
				{
					return existingHandlers;
				}
			}

			var updatedHandlers = new RemotingEventDelegate[existingHandlers.Length + 1];
			existingHandlers.CopyTo(updatedHandlers, 0);
			updatedHandlers[updatedHandlers.Length - 1] = handler;
			return updatedHandlers;
		}

		/// <summary>
		/// Example: removing index 1 from [a, b, c] copies a, then c, into a two-element array,
		/// giving [a, c]; removing the only element returns null rather than an empty array.
		/// </summary>
		private static RemotingEventDelegate[] RemoveHandler(RemotingEventDelegate[] existingHandlers, RemotingEventDelegate handler, out RemotingEventDelegate removedHandler)
		{
			if (existingHandlers == null)
			{
				removedHandler = null;
				return null;
			}

			var removeIndex = -1;
			for (var i = 0; i < existingHandlers.Length; i++)
			{
				if (existingHandlers[i] == handler)
				{
					removeIndex = i;
					break;
				}
			}

			if (removeIndex < 0)
			{
				removedHandler = null;
				return existingHandlers;
			}

			removedHandler = existingHandlers[removeIndex];

			if (existingHandlers.Length == 1)
			{
				return null;
			}

			var updatedHandlers = new RemotingEventDelegate[existingHandlers.Length - 1];

			if (removeIndex > 0)
			{
				Array.Copy(existingHandlers, 0, updatedHandlers, 0, removeIndex);
			}

			if (removeIndex < existingHandlers.Length - 1)
			{
				Array.Copy(existingHandlers, removeIndex + 1, updatedHandlers, removeIndex, existingHandlers.Length - removeIndex - 1);
			}

			return updatedHandlers;
		}
	}
}
