using Kentico.CMS.TreeEngine;

namespace APIExamplesCS
{
    public class TreeNodeUpdate
    {
        public static string Run()
        {
            TreeNode news;
            // Selects /news as cms.menuitem, sets its caption and writes the change back with
            // Update.
            TreeProvider tree = new TreeProvider();

            // Get node by path
            news = tree.SelectSingleNode("/news", TreePathTypeEnum.Explicit, "cms.menuitem");

            // Change value of the MenuItemCaption field
            news.SetValue("MenuItemCaption", "News");

            // Update node
            news.Update();

            // Final response
            return "The node has been updated. The new caption value is: " + news.GetValue("MenuItemCaption");
        }
    }
}
