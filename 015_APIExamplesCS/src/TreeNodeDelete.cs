using Kentico.CMS.TreeEngine;

namespace APIExamplesCS
{
    public class TreeNodeDelete
    {
        public static string Run()
        {
            // Creates an article under /home, reads it back by its alias path and deletes it, so
            // the tree ends as it started.
            TreeNode newNode = new TreeNode("cms.article");

            newNode.SetValue("NodeName", "Sample article");
            newNode.SetValue("NodeAlias", "sample article");
            newNode.SetValue("ArticleName", "Sample article name");
            newNode.SetValue("ArticleText", "Sample article text");

            // Insert new article node as child to /home
            newNode.Insert("/home", TreePathTypeEnum.Explicit);

            // Final response
            string retVal = "The node has been created. Its AliasPath is: " + (string)newNode.GetValue("AliasPath") + "\n";

            // Get AliasPath of the new node
            string nodePath = (string)newNode.GetValue("AliasPath");

            // Select the node entered from database
            TreeNode insNode;
            TreeProvider tree = new TreeProvider();

            // Looks the node up again by the AliasPath read after Insert, so it must have been
            // inserted first.
            insNode = tree.SelectSingleNode(nodePath, TreePathTypeEnum.Explicit, "cms.article");

            // Delete the node entered from database
            insNode.Delete();

            // Final response
            retVal += "The new node has been deleted.";

            return retVal;
        }
    }
}
