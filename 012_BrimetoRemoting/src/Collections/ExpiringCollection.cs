/*
 * Keeps items in a singly linked list headed by a root node, newest first, each stamped with the
 * UTC time it was stored, and hands expired items to a callback. Adding pushes at the head; taking
 * pops the head or the first predicate match, and every successful take then sweeps the tail for
 * items older than ExpirationTime. Removed nodes go to a free list and are reused by later adds,
 * so steady use allocates few nodes. No locking is done anywhere in the class.
 */
using System;

namespace Brimeto.Remoting.Collections
{
		/// <summary>
		/// Intput/Output collection with expiration time. 
		/// Whenever taking an item (<see cref="TryTake(out T)"/>) all the items that expired will be removed.
		/// Items added explicitly with <see cref="Add(T)"/> are subject to the expiration call immediately if <see cref="ExpirationTime"/> is negative. 
		/// </summary>
		public sealed class ExpiringCollection<T>
		{
				/// <summary>Initializes an instance of <see cref="ExpiringCollection{T}"/>.</summary>
				public ExpiringCollection( TimeSpan expirationTime, Action<T> onExpiration )
				{
						Root = new RootContainer( expirationTime, onExpiration );
				}

				/// <summary>Gets or sets age limit of items. Negative value will cause to expire new items immediately.</summary>
				public TimeSpan ExpirationTime
				{
						get { return Root.ExpirationTime; }
						set { Root.ExpirationTime = value; }
				}

				/// <summary>Adds a new item. The item may expire immediately and call on expirations delegate.</summary>
				public void Add( T value )
				{
						Root.Add( value );
				}

				/// <summary>Calls expiration for each items.</summary>
				public void ExpireAll( bool expireNewItemsImmediately = false )
				{
						Root.ExpireAll( expireNewItemsImmediately );
				}

				/// <summary>Tries to get the oldest item from the collection.</summary>
				public bool TryTake( out T value )
				{
						return Root.TryTake( out value );
				}

				/// <summary>Tries to get the first item that meets the predicate.</summary>
				public bool TryTake( Predicate<T> predicate, out T value )
				{
						return Root.TryTake( predicate, out value );
				}

				private RootContainer Root { get; }

				/// <summary>
				/// Acts as the list head through the explicit IContainer.Next, which maps to
				/// FirstChild, so the removal helpers can treat the root like any other predecessor
				/// node.
				/// </summary>
				private sealed class RootContainer : IContainer
				{
						public RootContainer( TimeSpan expirationTime, Action<T> onExpiration )
						{
								ExpirationTime = expirationTime;
								OnExpiration = onExpiration;
						}

						public bool IsEmpty => FirstChild == null;

						public TimeSpan ExpirationTime { get; set; }

						private Action<T> OnExpiration { get; }

						private IContainer FirstFree { get; set; }

						private IContainer FirstChild { get; set; }

						public void Add( T value )
						{
								// A negative limit means the item counts as already expired, so it
								// goes straight to the callback and is never stored.
								if ( ExpirationTime < TimeSpan.Zero )
								{
										OnExpiration( value );
								}
								else
								{
										FirstChild = this.GetContainer( value, FirstChild );
								}
						}

						public void ExpireAll( bool expireNewItemsImmediately )
						{
								if ( expireNewItemsImmediately )
								{
										// TimeSpan.MinValue is negative, so every later Add
										// expires its item at once.
										ExpirationTime = TimeSpan.MinValue;
								}
								IContainer container = this;
								while ( TryReleaseNext( container, out T value ) )
								{
										OnExpiration( value );
								}
						}

						public bool TryTake( out T value )
						{
								// Pops the head, which is the most recently added item.
								if ( TryReleaseNext( this, out value ) )
								{
										RemoveExpired();
										return true;
								}
								return false;
						}

						public bool TryTake( Predicate<T> predicate, out T value )
						{
								if ( IsEmpty )
								{
										value = default( T );
										return false;
								}

								IContainer container = this;
								// Stops on the first matching node, leaving container as its
								// predecessor; if nothing matches, container ends as the last node
								// and the release below returns false.
								for ( IContainer current = container.Next; current != null && !predicate( current.Value ); current = current.Next )
								{
										container = current;
								}

								bool hasItem = TryReleaseNext( container, out value );
								// The sweep runs whether or not a match was found.
								RemoveExpired();
								return hasItem;
						}

						private static IContainer ExtractNext( IContainer container )
						{
								IContainer removed = container.Next;
								container.Next = removed?.Next;
								removed.Next = null;
								return removed;
						}

						private IContainer GetContainer( T value, IContainer next )
						{
								if ( FirstFree == null )
								{
										return new Container().With( value, next );
								}

								IContainer container = FirstFree;
								FirstFree = FirstFree.Next;
								return container.With( value, next );
						}

						private bool TryReleaseNext( IContainer container, out T value )
						{
								if ( container.Next == null )
								{
										value = default( T );
										return false;
								}

								IContainer removed = ExtractNext( container );
								value = removed.Value;
								// The node is cleared of its value, dropping the reference to it,
								// and pushed onto the free list.
								FirstFree = removed.With( default( T ), FirstFree );
								return true;
						}

						private void RemoveExpired()
						{
								if ( IsEmpty )
								{
										return;
								}

								// Items stamped after this cutoff are still fresh; with a 10 s
								// limit and items aged 2 s, 5 s and 15 s, the walk stops after the
								// 5 s item and only the 15 s item is expired.
								DateTime expirationTime = DateTime.UtcNow.Subtract( ExpirationTime );
								IContainer prev = this;
								// Because nodes are ordered newest first, everything after the
								// first stale node is older and is released too; a null Next gives
								// a false comparison and ends the walk.
								while ( prev.Next?.Timestamp > expirationTime )
								{
										prev = prev.Next;
								}

								while ( TryReleaseNext( prev, out T value ) )
								{
										OnExpiration( value );
								}
						}

						IContainer IContainer.Next
						{
								get { return FirstChild; }
								set { FirstChild = value; }
						}

						T IContainer.Value => throw new NotSupportedException( "Root container does not have a value." );

						DateTime IContainer.Timestamp => throw new NotSupportedException( "Root container does not have a timestamp." );

						IContainer IContainer.With( T value, IContainer next ) => throw new NotSupportedException( "Root container cannot have a value" );
				}

				private interface IContainer
				{
						IContainer Next { get; set; }

						T Value { get; }

						DateTime Timestamp { get; }

						IContainer With( T value, IContainer next );
				}

				private sealed class Container : IContainer
				{
						public IContainer Next { get; set; }

						public T Value { get; private set; }

						public DateTime Timestamp { get; private set; }

						public IContainer With( T value, IContainer next )
						{
								Next = next;
								Value = value;
								Timestamp = DateTime.UtcNow;
								return this;
						}
				}
		}
}
