/*
 * Reads the menu-item node at the explicit path /products and returns a two-line string with its
 * node name and its menu item caption.
 */
using Kentico.CMS.TreeEngine;

namespace APIExamplesCS
{
    public class TreeProviderSelectSingleNode
    {
        public static string Run()
        {
            TreeProvider tree = new TreeProvider();
            TreeNode node = tree.SelectSingleNode("/products", TreePathTypeEnum.Explicit, "cms.menuitem");

            string retVal = "The name of the node is: " + (string)node.GetValue("NodeName") + "\n";
            retVal += "The menu item caption is: " + (string)node.GetValue("MenuItemCaption");

            return retVal;
        }
    }
}
