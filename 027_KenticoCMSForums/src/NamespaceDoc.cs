/*
 * Declares an empty public class with no members in this namespace.
 */
namespace Kentico.CMS.Forums
{
    public class NamespaceDoc
    {
        
    }
}
