using System.Collections.Generic;

namespace Azure_Management_Suite_Collection.SQLDatabaseClasses
{
    /// <summary>
    /// The answer of servers/administrators: the Active Directory administrators of a SQL server.
    /// </summary>
    public class SQLDetailsClass
    {
        public List<SQloginDetails> value { get; set; }
    }

    public class SQloginDetails
    {
        public string name { get; set; }
        public SQloginProperties properties { get; set; }
    }

    public class SQloginProperties
    {
        public string login { get; set; }
        public string sid { get; set; }
    }

    /// <summary>
    /// The answer of servers/databases: the databases of a SQL server.
    /// </summary>
    public class SQLDBClass
    {
        public List<SQLDatabaseDetails> value { get; set; }
    }

    public class SQLDatabaseDetails
    {
        public string name { get; set; }
        public SQLDatabaseProperties properties { get; set; }
    }

    public class SQLDatabaseProperties
    {
        public string requestedServiceObjectiveName { get; set; }
    }
}
