using System;
using System.Collections.Generic;

namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// The subscriptions the signed-in account can see.
    /// </summary>
    public class SubscriptionClass
    {
        public List<SubscriptionDetails> lstSubscription { get; set; }
    }

    public class SubscriptionDetails
    {
        public string subscriptionName { get; set; }
        public string subscriptionId { get; set; }
        public DateTime CreationDate { get; set; }
    }
}
