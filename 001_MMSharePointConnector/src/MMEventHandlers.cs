/*
 * Holds the add-in's MindManager document event subscriptions and lets callers turn delivery on
 * and off without unregistering. Each MMEvent registers one host event and forwards firings to its
 * handler only while its Enabled flag is set. MMEventHandlers owns the list of these and flips the
 * flags per event type or all at once. A bulk change pushes a snapshot tagged with a caller key,
 * and restoring with that key reapplies the newest matching snapshot and drops it, so nested
 * callers unwind in turn. A separate concurrent counter per topic GUID records which topics are
 * currently disabled.
 */
using System;
using System.Collections.Generic;
using MM8 = Elnerex.MindManager.Interop;
using System.Runtime.InteropServices;
using System.Collections.Concurrent;

namespace MMSharePointConnector
{
    public class MMEventHandlers
    {
        /// <summary>
        /// Class wrapper for storing event enabled states.
        /// </summary>
        private class EventsState
        {
            /// <summary>
            /// A null key is stored as an empty string.
            /// </summary>
            internal EventsState(string key)
            {
                Key = key ?? string.Empty;
                States = new Dictionary<MM8.MmDocumentEventFlags, bool>();
            }

            internal string Key { get; }
            internal Dictionary<MM8.MmDocumentEventFlags, bool> States { get; }
        }

        public MMEventHandlers()
        {
            _events = new List<MMEvent>();
            _eventsState = new List<EventsState>();

            // This is to keep track of MostRecentlyUsed or Favorite topic at a given location that we are
            // currently trying to sync.  We don't want to invoke the events (adding to MRU or Favorites)
            // as this was not initiated by the user.
            _disabledTopics = new ConcurrentDictionary<string, int>();
        }

        public void RegisterMMEvent(MM8.MmDocumentEventFlags eventType, bool onBefore, bool onAfter, Object pSource, MMEvent.MMEventHandler handlerMethod)
        {
            Logging.Log("Creating event handler.  " + eventType.ToString());

            MMEvent eHandler = new MMEvent(eventType, onBefore, onAfter, pSource, handlerMethod);

            Logging.Log("Adding event handler to handler list.  " + eventType.ToString());
            _events.Add(eHandler);
        }

        public void DisableTopicEvents(string guid)
        {
            // Counts nested disables. Two calls leave the count at 2, and the topic reads as
            // enabled again only after two EnableTopicEvents calls bring it back to 0.
            _disabledTopics.AddOrUpdate(guid, 1, (key, val) => val += 1);
        }

        public void EnableTopicEvents(string guid)
        {
            // For a GUID not yet present, enabling stores 0 rather than decrementing.
            _disabledTopics.AddOrUpdate(guid, 0, (key, val) => val -= 1);
        }

        public bool IsTopicEnabled(string guid)
        {
            // An absent GUID or a count of exactly 0 reads as enabled; any other count reads as
            // disabled.
            return _disabledTopics.TryGetValue(guid, out var val) == false || val == 0;
        }

        public void ClearDisabledTopics()
        {
            _disabledTopics.Clear();
        }

        /// <summary>
        /// Looks only at the first registered event of the given type. Returns false when none
        /// matches or when enumeration throws.
        /// </summary>
        public bool GetEventEnabledState(MM8.MmDocumentEventFlags eventType)
        {
            bool enabled = false;

            try
            {
                foreach(var mmEvent in _events)
                {
                    if(mmEvent.EventType == eventType)
                    {
                        enabled = mmEvent.Enabled;
                        break;
                    }
                }
                    
            }
            catch (Exception exp)
            {
                Logging.LogException(exp, "Error setting event state");
            }

            return enabled;
        }

        /// <summary>
        /// Sets only the first event of that type; an unknown type changes nothing.
        /// </summary>
        public void SetEventEnabledState(MM8.MmDocumentEventFlags eventType, bool state)
        {
            try
            {
                foreach (var mmEvent in _events)
                {
                    if (mmEvent.EventType == eventType)
                    {
                        mmEvent.Enabled = state;
                        break;
                    }
                }

            }
            catch (Exception exp)
            {
                Logging.LogException(exp, "Error setting event state");
            }
        }

        /// <summary>
        /// Temporarily turn on/off all events.
        /// </summary>
        /// <param name="state">Enable/Disabled state which will be applied to all events.</param>
        /// <param name="callingKey">Calling key which will be used as the caller identifier for restore state.</param>
        public void ChangeAllEventsEnabledState(bool state, string callingKey)
        {
            // Each event's prior state is recorded before it is overwritten, and the snapshot is
            // pushed in finally so a later restore finds it even if the loop threw partway. If two
            // events share a type, Add throws; the error is logged and the events after it keep
            // their current state.
            var lastState = new EventsState(callingKey);

            try
            {
                foreach (var mmEvent in _events)
                {
                    lastState.States.Add(mmEvent.EventType, mmEvent.Enabled);
                    mmEvent.Enabled = state;
                }
            }
            catch (Exception exp)
            {
                Logging.LogException(exp, $"Error Setting All Event states to {state}");
            }
            finally
            {
                _eventsState.Add(lastState);
            }
        }

        /// <summary>
        /// Restore previously saved enabled state.
        /// </summary>
        /// <param name="callingKey">Key that is linked with the values to post.</param>
        public void RestoreAllEventsEnabledState(string callingKey)
        {
            // The last snapshot with the key wins, so nested change/restore pairs using one key
            // unwind innermost first. Event types missing from the snapshot stay as they are, and
            // the snapshot is removed even if reapplying fails. An unknown key does nothing.
            int foundIndex = _eventsState.FindLastIndex(st => st.Key == callingKey);
            if (foundIndex >= 0)
            {
                try
                {
                    var lastState = _eventsState[foundIndex];
                    foreach (var mmEvent in _events)
                    {
                        if (lastState.States.TryGetValue(mmEvent.EventType, out var evtState))
                            mmEvent.Enabled = evtState;
                    }
                }
                catch (Exception exp)
                {
                    Logging.LogException(exp, "Error Setting All Event states for " + callingKey);
                }
                finally
                {
                    _eventsState.RemoveAt(foundIndex);
                }
            }
        }

        /// <summary>
        /// Detaches and deletes every host event, then sets the event list to null.
        /// </summary>
        public void CleanUp()
        {
            try
            {
                if (_events != null)
                {
                    foreach (MMEvent eHandler in _events)
                    {
                        eHandler.CleanUp();
                    }

                    _events.Clear();
                }
            }
            finally
            {
                _events = null;
            }
        }

        private List<MMEvent> _events;
        private List<EventsState> _eventsState;

        private ConcurrentDictionary<string, int> _disabledTopics;
    }

    public class MMEvent
    {
        public delegate void MMEventHandler(int eventFlag, MM8.MmEventTime time, Object pSource, ref Object pExtra);

        private MM8.Event _event;
        private MM8.MmDocumentEventFlags _eventType;
        private MM8.IEventEvents_FireEventHandler _fireEventHandler;
 
        /// <summary>
        /// Registers the host event for the document event type, before and/or after it happens, and
        /// hands it to the handler while the event is enabled.
        /// </summary>
        public MMEvent(MM8.MmDocumentEventFlags eventType, bool onBefore, bool onAfter, Object pSource, MMEventHandler handlerMethod)
        {
            _eventType = eventType;
            Enabled = true;
            // The before and after flags combine, so one MMEvent can receive both firings; both
            // false gives a time of 0.
            MM8.MmEventTime time = (onBefore ? MM8.MmEventTime.mmEventTimeBefore : 0) | (onAfter ? MM8.MmEventTime.mmEventTimeAfter : 0);
            _event = MMAppContext.Instance.MMApp.Events.Add(eventType, time, pSource);
            // The lambda is kept in a field so CleanUp can detach this exact delegate. Enabled is
            // checked at each firing, so disabling keeps the host registration in place.
            _fireEventHandler = (int eventFlag, MM8.MmEventTime eventTime, object source, ref object extra) =>
            {
                if (Enabled)
                    handlerMethod(eventFlag, eventTime, source, ref extra);
            };
            ((MM8.IEventEvents_Event)_event).Fire += _fireEventHandler;
        }

        public MM8.MmDocumentEventFlags EventType
        {
            get { return _eventType; }
            // Changing the type only changes how MMEventHandlers finds this event; the host
            // registration made in the constructor keeps the original type.
            set { _eventType = value; }
        }

        public bool Enabled { get; set; }


        public void CleanUp()
        {
            try
            {
                // A second call finds _event null and does nothing; failures are logged rather
                // than thrown.
                if(_event != null)
                {
                    ((MM8.IEventEvents_Event)_event).Fire -= _fireEventHandler;
                    _event.Delete();
                    Elnerex.ComUtilities.Release(_event);

                    _event = null;
                }
                
            }
            catch (Exception exp)
            {
                string err = "Unable to cleanup MM Event";
                Logging.LogException(exp, err);
            }
        }
    }
}
