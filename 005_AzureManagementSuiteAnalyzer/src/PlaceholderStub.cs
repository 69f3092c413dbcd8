/*
 * An empty public class with only a parameterless constructor and no members.
 */
#region "Imports"
#endregion
namespace Azure_Management_Suite_Analyzer
{
    public class PlaceholderStub
    {

        #region "Constructor"
        public PlaceholderStub() { }
        #endregion
    }


}
