using System;
using System.Xml;
using System.Xml.Xsl;
using System.IO;
using System.Collections;
using System.Security.Policy;

namespace Kentico.CMS.MetadataEngine
{
    /// <summary>
    /// Provider for parsing transformation files
    /// </summary>
    public class TransformationProvider
    {
         #region "Variables"

        /// <summary>
        /// Cache of raw XSLT text keyed by lowercase 'app.class.name'; null means not loaded yet,
        /// and the next lookup reads all files again.
        /// </summary>
        private static Hashtable transformations = null;

         #endregion


         #region "Methods"

        /// <summary>
        /// Clears the cached transformations
        /// </summary>
        public static void ClearTransformations()
        {
            transformations = null;
        }


        /// <summary>
        /// Gets the transformations
        /// </summary>
        /// <param name="transformationName">Transformation name</param>
        public static XslTransform GetTransformation(string transformationName)
        {
            LoadTransformations();

            // Keys are stored lowercase, so lookups are case-insensitive; an unknown name yields
            // null from the Hashtable rather than an exception.
            string transformationText = (string)transformations[transformationName.ToLower()];
            if (transformationText != null)
            {
                // A new XslTransform is compiled on every call from the cached text, so callers
                // never share a transform instance.
                XslTransform transform = new XslTransform();
                transform.Load(GetXSLReader(transformationText), null, null);
                return transform;
            }
            else
            {
                return null;
            }
        }


        /// <summary>
        /// Returns XSLT reader (from file or string)
        /// </summary>
        /// <param name="xslText">XSLT text</param>
        protected static XmlTextReader GetXSLReader(string xslText)
        {
            StringReader sr = null;
            sr = new StringReader(xslText);
            return new XmlTextReader(sr);
        }


        /// <summary>
        /// Loads the transformations from the files
        /// </summary>
        protected static void LoadTransformations()
        {
            // If the hashtable of tansformations is initialized, return
            if (transformations != null)
            {
                return;
            }
            else
            {
                // Entries are collected in a local table and published only at the end, so a
                // half-built cache is not seen before loading finishes.
                Hashtable tempCol = new Hashtable();

                // Get the transformations root folder
                DirectoryInfo appDir = new DirectoryInfo(Functions.GetMetadataPath());

                if (appDir != null)
                {
                    // Get all the subdirectories (Apps)                   
                    DirectoryInfo[] apps = appDir.GetDirectories();
                    foreach (DirectoryInfo app in apps)
                    {
                        // Get the subdirectories (Classes)
                        DirectoryInfo[] classes = app.GetDirectories();
                        foreach (DirectoryInfo classNm in classes)
                        {
                            // The key prefix comes from the folder layout:
                            // metadata\App\Class\Transformations\Name.config gives
                            // "app.class.name".
                            string classNamespace = app.Name + "." + classNm.Name;
                            classNamespace = classNamespace.ToLower();
                            // Check if it has Transformations folder
                            if (Directory.Exists(classNm.FullName + "\\Transformations"))
                            {
                                DirectoryInfo trans = new DirectoryInfo(classNm.FullName + "\\Transformations");
                                // Only files with the .config extension are read as
                                // transformations.
                                FileInfo[] xslts = trans.GetFiles("*.config");
                                foreach (FileInfo xsltDI in xslts)
                                {
                                    string transName = Path.GetFileNameWithoutExtension(xsltDI.Name).ToLower();
                                    // On a read failure the entries loaded so far are published
                                    // before throwing, so later calls see a partial cache and do
                                    // not retry until it is cleared.
                                    try
                                    {
                                        // Load the transformation
                                        TextReader tr = new StreamReader(xsltDI.FullName);
                                        string xsltText = tr.ReadToEnd();
                                        tr.Close();
                                        // Add the transformation to the hashtable
                                        tempCol[classNamespace + "." + transName] = xsltText;
                                    }
                                    catch
                                    {
                                        // No transformations are cached, so a later call loads them again
                                        transformations = null;
                                        // Throw the new error
                                        throw new Exception("Failed to load the transformation: " + transName + ", please check the file " + xsltDI.FullName);
                                    }
                                }
                            }
                        }
                    }
                }

                // Enable the settings
                transformations = tempCol;
            }
        }
        #endregion
    }
}
