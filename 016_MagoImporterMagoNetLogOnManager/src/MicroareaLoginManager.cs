/*
 * Lets callers subscribe to and unsubscribe from the public events of a partial SOAP HTTP client
 * proxy class without taking a lock. Each event has its own private delegate field, so no two
 * events share state. Every add and remove accessor follows one pattern. It reads the current
 * delegate, builds a combined or reduced delegate from that snapshot, and publishes it with
 * Interlocked.CompareExchange only if the field still holds the snapshot, retrying otherwise.
 * Delegates are immutable, so any copy taken of a field is a complete invocation list, never a
 * half-edited one.
 */
namespace MagoImporter.MagoNetLogOnManager {

    public partial class MicroareaLoginManager : System.Web.Services.Protocols.SoapHttpClientProtocol {

		/// <summary>
		/// Both accessors of this event change the field ad only through CompareExchange, so a
		/// subscription made on one thread cannot overwrite one made at the same moment on another.
		/// </summary>
		public event GetLoggedUsersNumberCompletedEventHandler GetLoggedUsersNumberCompleted {
				// Delegate.Combine(null, value) returns value itself, so the first subscriber
				// becomes the whole delegate stored in ad. Combine(previous, null) returns
				// previous, so adding null leaves the list as it was.
				add {
						// Takes the snapshot the loop starts from. A stale read here costs only an
						// extra pass, because CompareExchange below rejects a snapshot that no
						// longer matches the field.
						GetLoggedUsersNumberCompletedEventHandler handler = this.ad;
						GetLoggedUsersNumberCompletedEventHandler previous;
						// Trace of two racing adds on an empty event: A and B both read null, A
						// builds A, B builds B. A's exchange succeeds and ad becomes A. B's
						// exchange finds A, not null, so B loops, combines A with B, and stores
						// A+B.
						do {
								previous = handler;
								// The new delegate is built from previous, not from a fresh read
								// of ad, so the exchange can confirm that nothing changed between
								// the read and the write.
								GetLoggedUsersNumberCompletedEventHandler newInstance = ((GetLoggedUsersNumberCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								// CompareExchange writes newInstance only when ad still refers to
								// previous, comparing by reference, and returns what ad held
								// before the call. That return value both shows whether the write
								// happened and seeds the next pass.
								handler = System.Threading.Interlocked.CompareExchange(ref this.ad, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				// If value was never added, Delegate.Remove returns the same delegate it was
				// given. The exchange then writes that identical reference back and the loop exits
				// after one pass.
				remove {
						// The remove path mirrors the add path, with Delegate.Remove in place of
						// Delegate.Combine.
						GetLoggedUsersNumberCompletedEventHandler handler = this.ad;
						GetLoggedUsersNumberCompletedEventHandler previous;
						// previous is declared outside the do block because the while condition
						// cannot see variables declared inside the loop body.
						do {
								previous = handler;
								// When the last subscriber is removed, Delegate.Remove returns
								// null. ad goes back to its empty state, and a later add starts
								// again from Combine(null, value).
								GetLoggedUsersNumberCompletedEventHandler newInstance = ((GetLoggedUsersNumberCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								// The loop test casts both sides to object so it checks reference
								// identity. The delegate == operator compares invocation lists by
								// value, so a rebuilt but equal list could end the loop even
								// though the exchange had failed.
								handler = System.Threading.Interlocked.CompareExchange(ref this.ad, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// Adding the same handler twice through this event stores it twice in the list held by ae,
		/// and one remove takes off only one copy.
		/// </summary>
		public event GetCompanyLoggedUsersNumberCompletedEventHandler GetCompanyLoggedUsersNumberCompleted {
				add {
						GetCompanyLoggedUsersNumberCompletedEventHandler handler = this.ae;
						GetCompanyLoggedUsersNumberCompletedEventHandler previous;
						do {
								previous = handler;
								// Delegate.Combine returns the base Delegate type, so the result
								// is cast back. previous and value share one delegate type here,
								// so Combine accepts them and the cast holds.
								GetCompanyLoggedUsersNumberCompletedEventHandler newInstance = ((GetCompanyLoggedUsersNumberCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ae, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetCompanyLoggedUsersNumberCompletedEventHandler handler = this.ae;
						GetCompanyLoggedUsersNumberCompletedEventHandler previous;
						do {
								previous = handler;
								// Removing from an event with no subscribers does no harm.
								// Remove(null, value) yields null, CompareExchange swaps null for
								// null, and the loop ends on its first pass.
								GetCompanyLoggedUsersNumberCompletedEventHandler newInstance = ((GetCompanyLoggedUsersNumberCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ae, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// Combine appends value after the existing entries, so the list in af keeps subscribers in
		/// the order in which their exchanges succeeded.
		/// </summary>
		public event GetLoggedUsersCompletedEventHandler GetLoggedUsersCompleted {
				add {
						GetLoggedUsersCompletedEventHandler handler = this.af;
						GetLoggedUsersCompletedEventHandler previous;
						do {
								previous = handler;
								GetLoggedUsersCompletedEventHandler newInstance = ((GetLoggedUsersCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								// When the exchange fails, the newInstance built on this pass is
								// simply dropped. The next pass builds a new one from the value
								// just returned.
								handler = System.Threading.Interlocked.CompareExchange(ref this.af, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetLoggedUsersCompletedEventHandler handler = this.af;
						GetLoggedUsersCompletedEventHandler previous;
						do {
								// Trace of a remove racing an add: af holds X. Thread A reads X
								// and builds null. Thread B adds Y and stores X+Y. A's exchange
								// finds X+Y and fails. A retries with Remove(X+Y, X), gets Y, and
								// stores it.
								previous = handler;
								GetLoggedUsersCompletedEventHandler newInstance = ((GetLoggedUsersCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.af, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// The accessors are lock-free but not wait-free. Under heavy contention one caller may
		/// loop several times, yet each round some caller's exchange succeeds, so the system as a
		/// whole keeps moving.
		/// </summary>
		public event GetLoggedUsersAdvancedCompletedEventHandler GetLoggedUsersAdvancedCompleted {
				add {
						GetLoggedUsersAdvancedCompletedEventHandler handler = this.ag;
						GetLoggedUsersAdvancedCompletedEventHandler previous;
						do {
								previous = handler;
								GetLoggedUsersAdvancedCompletedEventHandler newInstance = ((GetLoggedUsersAdvancedCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								// No lock is taken, on this instance or elsewhere, so code that
								// locks the proxy object cannot block subscription through these
								// accessors.
								handler = System.Threading.Interlocked.CompareExchange(ref this.ag, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetLoggedUsersAdvancedCompletedEventHandler handler = this.ag;
						GetLoggedUsersAdvancedCompletedEventHandler previous;
						do {
								previous = handler;
								GetLoggedUsersAdvancedCompletedEventHandler newInstance = ((GetLoggedUsersAdvancedCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								// Passing null to remove makes Delegate.Remove return previous
								// unchanged. ag keeps its subscribers and the loop exits after one
								// compare.
								handler = System.Threading.Interlocked.CompareExchange(ref this.ag, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// If value is itself a multicast delegate, Combine appends its whole list. A later remove
		/// with that same delegate takes it off only where that sequence appears as one contiguous
		/// run, searching from the end.
		/// </summary>
		public event GetTokenProcessTypeCompletedEventHandler GetTokenProcessTypeCompleted {
				add {
						GetTokenProcessTypeCompletedEventHandler handler = this.ah;
						GetTokenProcessTypeCompletedEventHandler previous;
						do {
								previous = handler;
								GetTokenProcessTypeCompletedEventHandler newInstance = ((GetTokenProcessTypeCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								// A plain assignment of newInstance here would let two racing adds
								// start from the same snapshot, and the later write would drop the
								// earlier subscriber. The exchange and retry prevent that lost
								// update.
								handler = System.Threading.Interlocked.CompareExchange(ref this.ah, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetTokenProcessTypeCompletedEventHandler handler = this.ah;
						GetTokenProcessTypeCompletedEventHandler previous;
						do {
								previous = handler;
								GetTokenProcessTypeCompletedEventHandler newInstance = ((GetTokenProcessTypeCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ah, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// ai is read once before the loop and afterwards only through CompareExchange results, so
		/// each pass works against the newest value any other thread has published.
		/// </summary>
		public event GetCalNumberCompletedEventHandler GetCalNumberCompleted {
				add {
						GetCalNumberCompletedEventHandler handler = this.ai;
						GetCalNumberCompletedEventHandler previous;
						do {
								previous = handler;
								GetCalNumberCompletedEventHandler newInstance = ((GetCalNumberCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								// After each exchange, handler holds the value actually found in
								// ai. If that equals previous the write went through. Otherwise it
								// becomes the next snapshot without a second read of the field.
								handler = System.Threading.Interlocked.CompareExchange(ref this.ai, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetCalNumberCompletedEventHandler handler = this.ai;
						GetCalNumberCompletedEventHandler previous;
						do {
								previous = handler;
								// With a handler subscribed twice, as in the list X, Y, X, Remove
								// drops the final X and leaves X, Y in ai. A second remove is
								// needed to clear the first copy.
								GetCalNumberCompletedEventHandler newInstance = ((GetCalNumberCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ai, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// Only Delegate.Combine and Delegate.Remove run inside these accessors. No subscriber code
		/// executes while aj is being updated, so a handler cannot re-enter the loop.
		/// </summary>
		public event ValidateUserCompletedEventHandler ValidateUserCompleted {
				add {
						ValidateUserCompletedEventHandler handler = this.aj;
						ValidateUserCompletedEventHandler previous;
						do {
								previous = handler;
								ValidateUserCompletedEventHandler newInstance = ((ValidateUserCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								// Each pass builds a new delegate rather than editing the old one.
								// An add therefore allocates in proportion to the current
								// subscriber count, again for each lost race.
								handler = System.Threading.Interlocked.CompareExchange(ref this.aj, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						ValidateUserCompletedEventHandler handler = this.aj;
						ValidateUserCompletedEventHandler previous;
						do {
								previous = handler;
								ValidateUserCompletedEventHandler newInstance = ((ValidateUserCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.aj, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// Remove matches by delegate equality, meaning the same method on the same target. A
		/// different delegate instance wrapping that method and target therefore still unsubscribes
		/// the handler added earlier.
		/// </summary>
		public event ChangePasswordCompletedEventHandler ChangePasswordCompleted {
				add {
						ChangePasswordCompletedEventHandler handler = this.ak;
						ChangePasswordCompletedEventHandler previous;
						do {
								previous = handler;
								ChangePasswordCompletedEventHandler newInstance = ((ChangePasswordCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								// If ak changes from X to Y and back to the same X reference
								// between the read and the exchange, the exchange still succeeds.
								// X is immutable, so combining from it gives the correct result.
								handler = System.Threading.Interlocked.CompareExchange(ref this.ak, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						ChangePasswordCompletedEventHandler handler = this.ak;
						ChangePasswordCompletedEventHandler previous;
						do {
								previous = handler;
								// A lambda that captures a variable gets a new target object each
								// time it is created. A newly written lambda passed to remove does
								// not equal the one added, Remove returns previous, and the old
								// handler stays in ak.
								ChangePasswordCompletedEventHandler newInstance = ((ChangePasswordCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ak, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// Like every event here, this one touches only its own field, al. Contention on one event
		/// never forces retries on another.
		/// </summary>
		public event LoginCompactCompletedEventHandler LoginCompactCompleted {
				add {
						LoginCompactCompletedEventHandler handler = this.al;
						LoginCompactCompletedEventHandler previous;
						do {
								previous = handler;
								LoginCompactCompletedEventHandler newInstance = ((LoginCompactCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								// The exchange uses the generic reference-type overload of
								// CompareExchange, so the delegate is stored and compared as an
								// object reference with no boxing or copying of the list.
								handler = System.Threading.Interlocked.CompareExchange(ref this.al, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						LoginCompactCompletedEventHandler handler = this.al;
						LoginCompactCompletedEventHandler previous;
						do {
								previous = handler;
								LoginCompactCompletedEventHandler newInstance = ((LoginCompactCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								// A successful removal publishes a shorter list in al. Any copy of
								// the field taken before this write still holds the old list.
								handler = System.Threading.Interlocked.CompareExchange(ref this.al, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// Subscribers of this event accumulate in am. Adds and removes from any thread are applied
		/// one at a time by the exchange, never merged.
		/// </summary>
		public event LoginCompletedEventHandler LoginCompleted {
				add {
						LoginCompletedEventHandler handler = this.am;
						LoginCompletedEventHandler previous;
						do {
								previous = handler;
								LoginCompletedEventHandler newInstance = ((LoginCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								// newInstance is declared inside the loop body, so each pass
								// starts with a fresh result and nothing from a failed pass leaks
								// into the next.
								handler = System.Threading.Interlocked.CompareExchange(ref this.am, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						LoginCompletedEventHandler handler = this.am;
						LoginCompletedEventHandler previous;
						do {
								previous = handler;
								LoginCompletedEventHandler newInstance = ((LoginCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								// If another thread already removed value, Remove against the
								// newer snapshot finds nothing to take off and writes that
								// snapshot back unchanged.
								handler = System.Threading.Interlocked.CompareExchange(ref this.am, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// an starts as null while nothing is subscribed. The add and remove paths both handle that
		/// null without a special case.
		/// </summary>
		public event LoginEasyLookSystemCompletedEventHandler LoginEasyLookSystemCompleted {
				add {
						LoginEasyLookSystemCompletedEventHandler handler = this.an;
						LoginEasyLookSystemCompletedEventHandler previous;
						do {
								previous = handler;
								LoginEasyLookSystemCompletedEventHandler newInstance = ((LoginEasyLookSystemCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								// Two threads adding the same handler at once both succeed in
								// turn, so an ends up holding that handler twice.
								handler = System.Threading.Interlocked.CompareExchange(ref this.an, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						LoginEasyLookSystemCompletedEventHandler handler = this.an;
						LoginEasyLookSystemCompletedEventHandler previous;
						do {
								previous = handler;
								LoginEasyLookSystemCompletedEventHandler newInstance = ((LoginEasyLookSystemCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.an, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// The retry loop has no upper bound on passes. It ends only once an exchange on ao
		/// succeeds, which means the update has been applied.
		/// </summary>
		public event GetLoginInformationCompletedEventHandler GetLoginInformationCompleted {
				add {
						GetLoginInformationCompletedEventHandler handler = this.ao;
						GetLoginInformationCompletedEventHandler previous;
						do {
								previous = handler;
								GetLoginInformationCompletedEventHandler newInstance = ((GetLoginInformationCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ao, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetLoginInformationCompletedEventHandler handler = this.ao;
						GetLoginInformationCompletedEventHandler previous;
						do {
								previous = handler;
								GetLoginInformationCompletedEventHandler newInstance = ((GetLoginInformationCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								// A remove that reduces a two-entry list leaves a single-cast
								// delegate in ao rather than a multicast delegate of one.
								handler = System.Threading.Interlocked.CompareExchange(ref this.ao, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// The += and -= operators on this event call these accessors, so subscription code
		/// elsewhere needs no synchronization of its own around ap.
		/// </summary>
		public event LogOffCompletedEventHandler LogOffCompleted {
				add {
						LogOffCompletedEventHandler handler = this.ap;
						LogOffCompletedEventHandler previous;
						do {
								previous = handler;
								LogOffCompletedEventHandler newInstance = ((LogOffCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ap, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						LogOffCompletedEventHandler handler = this.ap;
						LogOffCompletedEventHandler previous;
						do {
								previous = handler;
								LogOffCompletedEventHandler newInstance = ((LogOffCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								// Removing while another thread removes a different handler
								// settles like racing adds: one exchange wins, the other retries
								// from the list it returned, and both handlers end up gone.
								handler = System.Threading.Interlocked.CompareExchange(ref this.ap, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// aq holds subscribers in the order they were added. A remove leaves the remaining entries
		/// in their original order.
		/// </summary>
		public event GetUserNameCompletedEventHandler GetUserNameCompleted {
				add {
						GetUserNameCompletedEventHandler handler = this.aq;
						GetUserNameCompletedEventHandler previous;
						do {
								previous = handler;
								GetUserNameCompletedEventHandler newInstance = ((GetUserNameCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.aq, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetUserNameCompletedEventHandler handler = this.aq;
						GetUserNameCompletedEventHandler previous;
						do {
								previous = handler;
								GetUserNameCompletedEventHandler newInstance = ((GetUserNameCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.aq, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// This event follows the same scheme over ar. Order between a racing add and remove
		/// depends only on which exchange lands first.
		/// </summary>
		public event GetUserDescriptionByIdCompletedEventHandler GetUserDescriptionByIdCompleted {
				add {
						GetUserDescriptionByIdCompletedEventHandler handler = this.ar;
						GetUserDescriptionByIdCompletedEventHandler previous;
						do {
								previous = handler;
								GetUserDescriptionByIdCompletedEventHandler newInstance = ((GetUserDescriptionByIdCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ar, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetUserDescriptionByIdCompletedEventHandler handler = this.ar;
						GetUserDescriptionByIdCompletedEventHandler previous;
						do {
								previous = handler;
								GetUserDescriptionByIdCompletedEventHandler newInstance = ((GetUserDescriptionByIdCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ar, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// at is the backing field for this event. A remove that finds it empty returns at once
		/// after a null-for-null exchange.
		/// </summary>
		public event GetUserDescriptionByNameCompletedEventHandler GetUserDescriptionByNameCompleted {
				add {
						GetUserDescriptionByNameCompletedEventHandler handler = this.at;
						GetUserDescriptionByNameCompletedEventHandler previous;
						do {
								previous = handler;
								GetUserDescriptionByNameCompletedEventHandler newInstance = ((GetUserDescriptionByNameCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.at, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetUserDescriptionByNameCompletedEventHandler handler = this.at;
						GetUserDescriptionByNameCompletedEventHandler previous;
						do {
								previous = handler;
								GetUserDescriptionByNameCompletedEventHandler newInstance = ((GetUserDescriptionByNameCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.at, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// Subscriptions to this event live in au. Each successful accessor call changes that field
		/// by exactly one Combine or Remove.
		/// </summary>
		public event IsNTUserCompletedEventHandler IsNTUserCompleted {
				add {
						IsNTUserCompletedEventHandler handler = this.au;
						IsNTUserCompletedEventHandler previous;
						do {
								previous = handler;
								IsNTUserCompletedEventHandler newInstance = ((IsNTUserCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.au, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						IsNTUserCompletedEventHandler handler = this.au;
						IsNTUserCompletedEventHandler previous;
						do {
								previous = handler;
								IsNTUserCompletedEventHandler newInstance = ((IsNTUserCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.au, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// av may be replaced many times while other threads read it. Each replacement is a whole
		/// new delegate, so a reader holding an older copy keeps a consistent list.
		/// </summary>
		public event GetDbOwnerCompletedEventHandler GetDbOwnerCompleted {
				add {
						GetDbOwnerCompletedEventHandler handler = this.av;
						GetDbOwnerCompletedEventHandler previous;
						do {
								previous = handler;
								GetDbOwnerCompletedEventHandler newInstance = ((GetDbOwnerCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.av, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetDbOwnerCompletedEventHandler handler = this.av;
						GetDbOwnerCompletedEventHandler previous;
						do {
								previous = handler;
								GetDbOwnerCompletedEventHandler newInstance = ((GetDbOwnerCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.av, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// aw is only ever written by the exchanges in these two accessors, and each write is a
		/// delegate derived from the value it replaces.
		/// </summary>
		public event IsCompanySecuredCompletedEventHandler IsCompanySecuredCompleted {
				add {
						IsCompanySecuredCompletedEventHandler handler = this.aw;
						IsCompanySecuredCompletedEventHandler previous;
						do {
								previous = handler;
								IsCompanySecuredCompletedEventHandler newInstance = ((IsCompanySecuredCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.aw, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						IsCompanySecuredCompletedEventHandler handler = this.aw;
						IsCompanySecuredCompletedEventHandler previous;
						do {
								previous = handler;
								IsCompanySecuredCompletedEventHandler newInstance = ((IsCompanySecuredCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.aw, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// Adding a handler already present in ax appends another copy instead of being ignored, so
		/// callers who need one subscription must remove before re-adding.
		/// </summary>
		public event GetAuthenticationInformationsCompletedEventHandler GetAuthenticationInformationsCompleted {
				add {
						GetAuthenticationInformationsCompletedEventHandler handler = this.ax;
						GetAuthenticationInformationsCompletedEventHandler previous;
						do {
								previous = handler;
								GetAuthenticationInformationsCompletedEventHandler newInstance = ((GetAuthenticationInformationsCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ax, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetAuthenticationInformationsCompletedEventHandler handler = this.ax;
						GetAuthenticationInformationsCompletedEventHandler previous;
						do {
								previous = handler;
								GetAuthenticationInformationsCompletedEventHandler newInstance = ((GetAuthenticationInformationsCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ax, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// ay follows the same lock-free update. A remove naming a handler that was never added
		/// costs one pass and changes nothing.
		/// </summary>
		public event GetAuthenticationNamesCompletedEventHandler GetAuthenticationNamesCompleted {
				add {
						GetAuthenticationNamesCompletedEventHandler handler = this.ay;
						GetAuthenticationNamesCompletedEventHandler previous;
						do {
								previous = handler;
								GetAuthenticationNamesCompletedEventHandler newInstance = ((GetAuthenticationNamesCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ay, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetAuthenticationNamesCompletedEventHandler handler = this.ay;
						GetAuthenticationNamesCompletedEventHandler previous;
						do {
								previous = handler;
								GetAuthenticationNamesCompletedEventHandler newInstance = ((GetAuthenticationNamesCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ay, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// Updates to az from several threads become a single sequence of exchanges. The final list
		/// equals applying the adds and removes one after another in the order they won.
		/// </summary>
		public event DeleteAssociationCompletedEventHandler DeleteAssociationCompleted {
				add {
						DeleteAssociationCompletedEventHandler handler = this.az;
						DeleteAssociationCompletedEventHandler previous;
						do {
								previous = handler;
								DeleteAssociationCompletedEventHandler newInstance = ((DeleteAssociationCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.az, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						DeleteAssociationCompletedEventHandler handler = this.az;
						DeleteAssociationCompletedEventHandler previous;
						do {
								previous = handler;
								DeleteAssociationCompletedEventHandler newInstance = ((DeleteAssociationCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.az, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// ba is touched by no other event's accessors, so retries here depend only on other
		/// callers subscribing to this same event.
		/// </summary>
		public event DeleteUserCompletedEventHandler DeleteUserCompleted {
				add {
						DeleteUserCompletedEventHandler handler = this.ba;
						DeleteUserCompletedEventHandler previous;
						do {
								previous = handler;
								DeleteUserCompletedEventHandler newInstance = ((DeleteUserCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ba, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						DeleteUserCompletedEventHandler handler = this.ba;
						DeleteUserCompletedEventHandler previous;
						do {
								previous = handler;
								DeleteUserCompletedEventHandler newInstance = ((DeleteUserCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.ba, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// As with the other events, bb returns to null after its last subscriber is removed.
		/// </summary>
		public event DeleteCompanyCompletedEventHandler DeleteCompanyCompleted {
				add {
						DeleteCompanyCompletedEventHandler handler = this.bb;
						DeleteCompanyCompletedEventHandler previous;
						do {
								previous = handler;
								DeleteCompanyCompletedEventHandler newInstance = ((DeleteCompanyCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.bb, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						DeleteCompanyCompletedEventHandler handler = this.bb;
						DeleteCompanyCompletedEventHandler previous;
						do {
								previous = handler;
								DeleteCompanyCompletedEventHandler newInstance = ((DeleteCompanyCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.bb, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// bc is updated with the same compare-and-retry loop. A combine on a snapshot already
		/// replaced by another thread is discarded, never stored.
		/// </summary>
		public event GetSystemDBConnectionStringCompletedEventHandler GetSystemDBConnectionStringCompleted {
				add {
						GetSystemDBConnectionStringCompletedEventHandler handler = this.bc;
						GetSystemDBConnectionStringCompletedEventHandler previous;
						do {
								previous = handler;
								GetSystemDBConnectionStringCompletedEventHandler newInstance = ((GetSystemDBConnectionStringCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.bc, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetSystemDBConnectionStringCompletedEventHandler handler = this.bc;
						GetSystemDBConnectionStringCompletedEventHandler previous;
						do {
								previous = handler;
								GetSystemDBConnectionStringCompletedEventHandler newInstance = ((GetSystemDBConnectionStringCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.bc, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// Subscribing twice and unsubscribing once leaves one copy of the handler in bd.
		/// </summary>
		public event GetEditionCompletedEventHandler GetEditionCompleted {
				add {
						GetEditionCompletedEventHandler handler = this.bd;
						GetEditionCompletedEventHandler previous;
						do {
								previous = handler;
								GetEditionCompletedEventHandler newInstance = ((GetEditionCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.bd, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetEditionCompletedEventHandler handler = this.bd;
						GetEditionCompletedEventHandler previous;
						do {
								previous = handler;
								GetEditionCompletedEventHandler newInstance = ((GetEditionCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.bd, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// be starts empty and grows only through Combine in the add accessor, one value per
		/// successful exchange.
		/// </summary>
		public event GetCountryCompletedEventHandler GetCountryCompleted {
				add {
						GetCountryCompletedEventHandler handler = this.be;
						GetCountryCompletedEventHandler previous;
						do {
								previous = handler;
								GetCountryCompletedEventHandler newInstance = ((GetCountryCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.be, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetCountryCompletedEventHandler handler = this.be;
						GetCountryCompletedEventHandler previous;
						do {
								previous = handler;
								GetCountryCompletedEventHandler newInstance = ((GetCountryCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.be, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}

		/// <summary>
		/// The last event repeats the scheme over bf: read a snapshot, build the new delegate,
		/// exchange, and retry until the field held the snapshot.
		/// </summary>
		public event GetInstallationVersionCompletedEventHandler GetInstallationVersionCompleted {
				add {
						GetInstallationVersionCompletedEventHandler handler = this.bf;
						GetInstallationVersionCompletedEventHandler previous;
						do {
								previous = handler;
								GetInstallationVersionCompletedEventHandler newInstance = ((GetInstallationVersionCompletedEventHandler)(System.Delegate.Combine(previous, value)));
								handler = System.Threading.Interlocked.CompareExchange(ref this.bf, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
				remove {
						GetInstallationVersionCompletedEventHandler handler = this.bf;
						GetInstallationVersionCompletedEventHandler previous;
						do {
								previous = handler;
								GetInstallationVersionCompletedEventHandler newInstance = ((GetInstallationVersionCompletedEventHandler)(System.Delegate.Remove(previous, value)));
								// Once this exchange returns the same reference as previous, bf
								// holds the list without value and the remove is complete.
								handler = System.Threading.Interlocked.CompareExchange(ref this.bf, newInstance, previous);
						} while ((object)handler != (object)previous);
				}
		}
	}
}
