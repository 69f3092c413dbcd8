namespace Azure_Management_Suite.Resources
{
    public partial class Dictionary
    {
    }
}
