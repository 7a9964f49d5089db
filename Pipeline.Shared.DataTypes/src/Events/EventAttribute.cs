/*
 * An attribute carrying an event name and EventType; with no AttributeUsage it may be applied once
 * to any target.
 */
using System;

namespace Pipeline.Shared.DataTypes.Events
{
    public class EventAttribute : Attribute
    {
        public string EventName { get; set; }
        public EventType EventType { get; set; }
    }
}
