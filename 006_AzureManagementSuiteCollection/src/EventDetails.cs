using System;

namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// One start or stop event of a VM read from the activity log.
    /// </summary>
    public class EventDetails
    {
        public string eventId { get; set; }
        public string correlationId { get; set; }
        public DateTime eventTimeStamp { get; set; }
    }
}
