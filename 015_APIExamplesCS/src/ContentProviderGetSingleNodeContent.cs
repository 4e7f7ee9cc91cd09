/*
 * Creates a content provider and returns, unchanged, the string it builds for the article node at
 * the explicit path /home/featuredproduct with the named article transformation.
 */
using Kentico.CMS.TreeEngine;

namespace APIExamplesCS
{
    public class ContentProviderGetSingleNodeContent
    {
        public static string Run()
        {
            Kentico.CMS.ContentEngine.ContentProvider contentProvider = new Kentico.CMS.ContentEngine.ContentProvider();
            string contentData = contentProvider.GetSingleNodeContent("/home/featuredproduct", TreePathTypeEnum.Explicit, "cms.article", "cms.article.default");

            return contentData;
        }
    }
}
