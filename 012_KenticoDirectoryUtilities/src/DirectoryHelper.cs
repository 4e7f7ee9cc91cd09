using System;
using System.IO;
using System.Runtime.InteropServices;

namespace Kentico.DirectoryUtilities
{
    /// <summary>
    /// System directory helper
    /// </summary>
    public class DirectoryHelper
    {
        /// <summary>
        /// Strings are marshalled as Unicode to the wide-character entry point.
        /// </summary>
        [DllImport("msvcrt.dll",SetLastError=true, EntryPoint="_wmkdir", CharSet=CharSet.Unicode)]
        private static extern int _mkdir(string path);

        [DllImport("msvcrt.dll", SetLastError = true, EntryPoint = "_wrmdir", CharSet = CharSet.Unicode)]
        private static extern int _rmdir(string path);

        /// <summary>
        /// Creates a directory
        /// </summary>
        /// <param name="path">Full path of the directory</param>
        /// <returns>Information about created directory</returns>
        public static DirectoryInfo CreateDirectory(string path)
        {
            // _mkdir creates one level only, so the parent must already exist. A non-zero return
            // means failure.
            int res = _mkdir(path);
            if (res!=0)
            {
                throw new ApplicationException("Error calling [msvcrt.dll]:_wmkdir("+path+"), error code: "+(res).ToString());
            }
            return new DirectoryInfo(path);
        }

        /// <summary>
        /// Deletes an empty directory
        /// </summary>
        /// <param name="path">Full path of the directory</param>
        public static void DeleteDirectory(string path)
        {
            int res = _rmdir(path);
            if (res!=0)
            {
                throw new ApplicationException("Error calling [msvcrt.dll]:_wrmdir("+path+"), error code: "+(res).ToString());
            }
        }

        /// <summary>
        /// Moves the directory, including all files and subdirectories to a new target path
        /// </summary>
        /// <param name="sourcePath">Original directory path</param>
        /// <param name="targetPath">Target directory path</param>
        public static void MoveDirectory(string sourcePath, string targetPath)
        {
            // The source is deleted only after the whole copy returns. If the copy throws, the
            // source stays in place and the target may be partly filled.
            CopyDirectory(sourcePath, targetPath);
            Directory.Delete(sourcePath, true);
        }

        /// <summary>
        /// Copies the directory, including all files and subdirectories to a new target path
        /// </summary>
        /// <param name="sourcePath">Original directory path</param>
        /// <param name="targetPath">Target directory path</param>
        public static void CopyDirectory(string sourcePath, string targetPath)
        {
            DirectoryInfo targetDir = null;
            DirectoryInfo sourceDir = new DirectoryInfo(sourcePath);
            FileInfo officialFile = null;
            FileInfo previousFile = null;

            // Creates target directory if not exists             
            if (!Directory.Exists(targetPath)) 
            {
                // Only the last level of targetPath is created here, so its parent must already
                // exist.
                CreateDirectory(targetPath);                
            }

            // Process subdirectories
            foreach (DirectoryInfo subdir in sourceDir.GetDirectories())
            {				
                targetDir = subdir;
                CopyDirectory(sourcePath + @"\" + targetDir.Name, targetPath + @"\" + targetDir.Name);					
            }

            // Process files
            foreach (FileInfo file in sourceDir.GetFiles())
            {				
                // Check if file already exists in destination directory
                officialFile = file;
                if (System.IO.File.Exists(targetPath + @"\" + officialFile.Name))
                {						
                    // Clearing the attributes of an existing target file lets CopyTo overwrite it
                    // even when it is read-only.
                    previousFile = new FileInfo(targetPath + @"\" + officialFile.Name);                                        
                    // Need to change the file attributes to the Normal state to be able to overwrite the file;
                    previousFile.Attributes = FileAttributes.Normal;
                }
                // Copy the file with overwrite = True
                officialFile.CopyTo(targetPath + @"\" + officialFile.Name, true);

                // A failure to reset the source file's attributes is ignored, so the copy still
                // counts as done.
                try
                {
                    // Change file attributes to the Normal state
                    officialFile.Attributes = FileAttributes.Normal;
                }
                catch
                {
                }
            } 
        }


        /// <summary>
        /// Ensures that the disk path exists
        /// </summary>
        /// <param name="path">Path to ensure</param>
        /// <param name="startingPath">Starting disk path</param>
        public static void EnsureDiskPath(string path, string startingPath)
        {
            string[] parts;
            string currentPath;

            int skip = 0;
            int i = 0;

            if (startingPath == null)
            {
                startingPath = String.Empty;
            }

            // A trailing backslash is removed so that the split count of startingPath matches the
            // levels it covers.
            if (startingPath.EndsWith(@"\"))
            {
                startingPath = startingPath.Substring(0, startingPath.Length - 1);
            }

            // The last segment is treated as a file name and dropped. A path with no backslash
            // makes LastIndexOf return -1, and Substring then throws.
            path = path.Substring(0, path.LastIndexOf(@"\"));

            parts = path.Split(new char[] { '\\' });
            currentPath = parts[0];

            // Skipping only applies when path starts with startingPath, compared
            // case-insensitively. Otherwise every level from index 1 is created.
            if ((String.Concat(startingPath, "") != "") && (path.ToLower().Trim().StartsWith(startingPath.ToLower().Trim())))
            {
                skip = startingPath.Split(new char[] { '\\' }).GetUpperBound(0);
            }

            // The loop starts at 1, so parts[0] (such as a drive "C:") is never created. Levels up
            // to index skip are assumed to exist. Example: path "C:\a\b\c\f.txt" with start
            // "C:\a\" gives parts [C:, a, b, c] and skip 1, so only "C:\a\b" and then "C:\a\b\c"
            // are created, in that order.
            for (i = 1; i <= parts.GetUpperBound(0); i++)
            {
                currentPath = currentPath + @"\" + parts[i];
                if (skip < i)
                {
                    // Check if each directory level exists
                    if (!System.IO.Directory.Exists(currentPath))
                    {
                        // Create the directory
                        CreateDirectory(currentPath);
                    }
                }
            }
        }
    }
} 
