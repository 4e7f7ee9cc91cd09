/*
 * Runs DirectoryHelper through one sequence of calls under a unique temporary folder: create,
 * create the folders of a nested file path, copy, move and delete. Each step relies on the folders
 * left by the one before it, and at the end the whole folder is removed with Directory.Delete.
 */
using System;
using System.IO;
using Kentico.DirectoryUtilities;
using Xunit;

namespace Kentico.Tests
{
    public class DirectoryHelperTests
    {
        /// <summary>
        /// A new GUID per test instance keeps a run from meeting folders left over from an earlier
        /// one.
        /// </summary>
        readonly string root = Path.Combine(Path.GetTempPath(), "dirhelper-" + Guid.NewGuid().ToString("N"));

        [Fact]
        public void DirectoriesAreCreatedCopiedMovedAndDeleted()
        {
            DirectoryHelper.CreateDirectory(root);
            // Creating a folder that already exists throws ApplicationException instead of being
            // ignored.
            Assert.Throws<ApplicationException>(() => DirectoryHelper.CreateDirectory(root));

            // Only the folders on the file's path are created; the file itself is written by the
            // next lines.
            DirectoryHelper.EnsureDiskPath(root + @"\a\b\file.txt", root);
            Assert.True(Directory.Exists(Path.Combine(root, "a", "b")));
            File.WriteAllText(Path.Combine(root, "a", "b", "file.txt"), "text");

            DirectoryHelper.CopyDirectory(root + @"\a", root + @"\copy");
            Assert.Equal("text", File.ReadAllText(Path.Combine(root, "copy", "b", "file.txt")));

            DirectoryHelper.MoveDirectory(root + @"\copy", root + @"\moved");
            Assert.False(Directory.Exists(Path.Combine(root, "copy")));
            Assert.True(File.Exists(Path.Combine(root, "moved", "b", "file.txt")));

            // A non-empty folder is refused with ApplicationException, while the empty folder
            // created next is deleted.
            Assert.Throws<ApplicationException>(() => DirectoryHelper.DeleteDirectory(root + @"\moved"));
            DirectoryHelper.CreateDirectory(root + @"\empty");
            DirectoryHelper.DeleteDirectory(root + @"\empty");
            Assert.False(Directory.Exists(Path.Combine(root, "empty")));
            Directory.Delete(root, true);
        }
    }
}
