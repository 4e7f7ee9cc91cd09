/*
 * Selects phone-class nodes by the path pattern /products/nokia/% and returns one line per row,
 * giving the node name and phone price.
 */
using Kentico.CMS.TreeEngine;
using System.Data;

namespace APIExamplesCS
{
    public class TreeProviderSelectNodes
    {
        public static string Run()
        {
            TreeProvider tree = new TreeProvider();
            DataSet dsMobilyPhones;
            string retVal = "";

            dsMobilyPhones = tree.SelectNodes("/products/nokia/%", TreePathTypeEnum.Explicit, "mobilestore.phone");

            // Only the first table of the returned DataSet is read, and an empty selection leaves
            // the result as an empty string.
            foreach (DataRow nPhone in dsMobilyPhones.Tables[0].Rows)
            {
                retVal += "Phone: " + nPhone["NodeName"] + " Price: " + nPhone["PhonePrice"] + "\n";
            }

            return retVal;
        }
    }
}
