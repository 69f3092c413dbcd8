/*
 * Declares an empty public class, with no members, in this namespace.
 */
namespace Azure_Management_Suite_Collection
{
    public class Class1
    {
    }
}
