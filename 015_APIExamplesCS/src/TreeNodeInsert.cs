/*
 * Builds a new news-type tree node and fills in its name, alias, title, summary, text and a
 * release date set to the current local time. It inserts the node under /news and returns a
 * message with the IDPath value read back from the node after the insert.
 */
using System;
using Kentico.CMS.TreeEngine;

namespace APIExamplesCS
{
    public class TreeNodeInsert
    {
        public static string Run()
        {
            TreeNode node = new TreeNode("cms.news");

            node.SetValue("NodeName", "New mobile phone from Nokia soon available!");
            node.SetValue("NodeAlias", "New mobile phone from Nokia soon available!");
            node.SetValue("NewsTitle", "New mobile phone from Nokia soon available!");
            node.SetValue("NewsSummary", "Some summary");
            node.SetValue("NewsText", "Some text");
            node.SetValue("NewsReleaseDate", DateTime.Now);

            node.Insert("/news", TreePathTypeEnum.Explicit);

            return "The node has been created. It's IDPath is: " + node.GetValue("IDPath");
        }
    }
}
