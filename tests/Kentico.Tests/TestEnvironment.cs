using System;
using System.IO;
using System.Reflection;
using Kentico.LicenseProvider;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Kentico.Tests
{
    /// <summary>
    /// What the tests share: they begin behind the licence check, and the metadata folder that
    /// the settings name ("metadata", relative to the working directory) lies in the test folder.
    /// </summary>
    public static class TestEnvironment
    {
        /// <summary>
        /// Marks the licence check as passed, as the test's own act (no key is made).
        /// </summary>
        public static void PassLicenseCheck(bool passed = true)
        {
            typeof(LicenseManager).GetField("mLicenseWasCheckedOK", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, passed);
            typeof(LicenseManager).GetField("mErrorMessage", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, null);
        }

        /// <summary>
        /// Makes the working directory the test folder and returns a new metadata folder in it,
        /// holding only the empty folder of the class test.article.
        /// </summary>
        public static string NewMetadataFolder()
        {
            Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory);
            string folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "metadata");
            if (Directory.Exists(folder))
            {
                Directory.Delete(folder, true);
            }
            Directory.CreateDirectory(Path.Combine(folder, "test", "article"));
            Kentico.CMS.MetadataEngine.MetadataProvider.ClearMetadata();
            return folder;
        }
    }
}
