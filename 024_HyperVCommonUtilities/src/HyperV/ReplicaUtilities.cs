using System;
using System.Globalization;
using System.Management;

namespace HyperV.Replica
{
    public static class ReplicaUtilities
    {
        /// <summary>
        /// The machine's Msvm_ReplicationRelationship of the given type (0 primary, 1 extended),
        /// told by the InstanceID ending ":0" or ":1"; null when it has none.
        /// </summary>
        public static ManagementObject GetReplicationRelationshipObject(ManagementObject virtualMachine, ushort relationshipType)
        {
            string suffix = ":" + relationshipType.ToString(CultureInfo.InvariantCulture);
            foreach (ManagementObject relationship in virtualMachine.GetRelated("Msvm_ReplicationRelationship"))
            {
                if (((string)relationship["InstanceID"]).EndsWith(suffix, StringComparison.Ordinal))
                {
                    return relationship;
                }
            }
            return null;
        }

        /// <summary>
        /// The relationship as text: health and state by name, the times in local time (empty
        /// when not set) and the type of the last replication.
        /// </summary>
        public static void PrintReplicationRelationshipObject(ManagementObject relationship, out string health, out string state, out string applicationConsistentTime,
                                                              out string lastReplicationTime, out string lastApplyTime, out string lastReplicationType)
        {
            ushort healthValue = (ushort)relationship["ReplicationHealth"];
            health = healthValue == 1 ? "Normal" : healthValue == 2 ? "Warning" : healthValue == 3 ? "Critical" : "Not applicable";

            ushort stateValue = (ushort)relationship["ReplicationState"];
            string[] states = { "Disabled", "Ready for replication", "Waiting to complete initial replication", "Replicating",
                                "Synced replication complete", "Recovered", "Committed", "Suspended", "Critical",
                                "Waiting to start resynchronization", "Resynchronizing", "Resynchronization suspended",
                                "Failover in progress", "Failback in progress", "Failback complete" };
            state = stateValue < states.Length ? states[stateValue] : stateValue.ToString(CultureInfo.InvariantCulture);

            applicationConsistentTime = Time(relationship["LastApplicationConsistentReplicationTime"]);
            lastReplicationTime = Time(relationship["LastReplicationTime"]);
            lastApplyTime = Time(relationship["LastApplyTime"]);

            ushort typeValue = (ushort)relationship["LastReplicationType"];
            string[] types = { "None", "Regular", "Application consistent", "Planned" };
            lastReplicationType = typeValue < types.Length ? types[typeValue] : typeValue.ToString(CultureInfo.InvariantCulture);
        }

        static string Time(object dmtfTime)
        {
            return dmtfTime == null ? string.Empty : ManagementDateTimeConverter.ToDateTime((string)dmtfTime).ToString(CultureInfo.CurrentCulture);
        }
    }
}
