namespace Azure_Management_Suite
{
    /// <summary>A page of the settings window's left list: the text shown and the page it opens.</summary>
    public class SettingsItem
    {
        public string Text { get; set; }
        public string Name { get; set; }

        public override string ToString()
        {
            return Text;
        }
    }

    /// <summary>A tenant of TenantDetails.xml as the tenant lists show it.</summary>
    public class ListSettingsItem
    {
        public string TenantName { get; set; }
        public string ClientID { get; set; }
        public string redirectURI { get; set; }
        public string UserName { get; set; }
        public string ClientSecret { get; set; }
        public string Status { get; set; }

        public override string ToString()
        {
            return TenantName;
        }
    }
}
