/*
 * Raises an event unless it is frozen; a raise made during a freeze is remembered and fired once
 * when the freeze count returns to zero. Freezes nest, so each FreezeEvent needs a matching
 * UnfreezeEvent.
 */
using System;

namespace BelreVo.Platform.Application.ICS.General
{
	public class FreezableEvent
	{
		private event EventHandler _eventHandler;
		public void Subscribe(EventHandler newSubscriber)
		{
			_eventHandler += newSubscriber;
		}

		public void Unsubscribe(EventHandler toRemove)
		{
			_eventHandler -= toRemove;
		}

		private int _frozen;
		private bool _fireWhenUnfrozen;
		public void TryRaiseEvent()
		{
			if (0 != _frozen)
			{
				_fireWhenUnfrozen = true;
				return;
			}
			_eventHandler?.Invoke(this, EventArgs.Empty);
			_fireWhenUnfrozen = false;
		}

		public void FreezeEvent()
		{
			++_frozen;
		}

		public void UnfreezeEvent()
		{
			--_frozen;
			if (_fireWhenUnfrozen)
			{
				TryRaiseEvent();
			}
		}
	}
}
