/*
 * Checks whether the user with ID 1 may read articles. A tree provider bound to that user backs a
 * security provider, and either the resource-level or the class-level read permission is enough to
 * grant access.
 */
using Kentico.CMS.TreeEngine;

namespace APIExamplesCS
{
    public class TreeSecurityProviderIsAuthorizedPerClass
    {
        public static string Run()
        {
            int UserID = 1;
            TreeProvider tree = new TreeProvider(UserID);
            TreeSecurityProvider tsp = new TreeSecurityProvider(tree);

            // Because || short-circuits, the article class permission is checked only when the
            // CMS.Content resource check returns false.
            if (tsp.IsAuthorizedPerResource("CMS.Content", "read") || (tsp.IsAuthorizedPerClass("cms.article", "read")))
            {
                // Permissions are granted for current user
                return "User with UserID = " + UserID + " is allowed to read articles.";
            }
            else
            {
                // Permissions are not granted for current user
                return "User with UserID = " + UserID + " is not allowed to read articles.";
            }
        }
    }
}
