using System;
using System.IO;
using Kentico.TestHost;
using OpenQA.Selenium;
using OpenQA.Selenium.Chrome;
using OpenQA.Selenium.Support.UI;
using Xunit;

namespace Kentico.CMSDesk.Tests
{
    /// <summary>
    /// The CMS web application begun behind the licence check, served over HTTP and driven in
    /// Debian's headless Chromium.
    /// </summary>
    public class Browser : IDisposable
    {
        public readonly string Address = WebApplication.Start("002_KenticoCMSCMSDesk", true).Listen();
        public readonly ChromeDriver Driver;

        public Browser()
        {
            ChromeOptions options = new ChromeOptions { BinaryLocation = "/usr/bin/chromium" };
            options.AddArguments("--headless", "--no-sandbox", "--disable-gpu", "--no-first-run", "--disable-background-networking", "--disable-component-update", "--disable-sync");
            Driver = new ChromeDriver(ChromeDriverService.CreateDefaultService("/usr/bin", "chromedriver"), options);
        }

        /// <summary>
        /// Signs the administrator in on the logon page; the browser lands on the desk's frameset.
        /// </summary>
        public void SignIn()
        {
            Driver.Navigate().GoToUrl(Address + "cmsdesk/logon.aspx");
            Driver.FindElement(By.Name("LogonForm1$ctl01")).SendKeys("administrator");
            Driver.FindElement(By.Name("LogonForm1$btnSubmit")).Click();
            Wait(d => d.Url == Address + "cmsdesk/default.aspx");
        }

        /// <summary>
        /// Waits until the condition holds (or gives a value), through frames that are loading.
        /// </summary>
        public T Wait<T>(Func<IWebDriver, T> condition)
        {
            WebDriverWait wait = new WebDriverWait(Driver, TimeSpan.FromSeconds(30));
            wait.IgnoreExceptionTypes(typeof(WebDriverException));
            return wait.Until(condition);
        }

        /// <summary>
        /// Waits for the element in the frame of the frame ... from the top (e.g. "desktop", "tree")
        /// and returns it; the driver stays in that frame.
        /// </summary>
        public IWebElement Find(By by, params string[] frames)
        {
            return Wait(d =>
            {
                d.SwitchTo().DefaultContent();
                foreach (string frame in frames)
                {
                    d.SwitchTo().Frame(frame);
                }
                return d.FindElement(by);
            });
        }

        public void Dispose()
        {
            Driver.Quit();
        }
    }

    public class BrowserTests : IClassFixture<Browser>
    {
        readonly Browser browser;

        public BrowserTests(Browser browser)
        {
            this.browser = browser;
        }

        [Fact]
        public void ContentTreeExpandsANodeAndItsDocumentClickedShowsInTheViewFrame()
        {
            browser.SignIn();
            browser.Find(By.XPath("//td[text()='Content']"), "header").Click();

            // The content menu loads the tree again, with the root as the node to find: wait for that tree.
            browser.Wait(d => browser.Find(By.Id("togImg_/13"), "desktop", "tree") != null && ((IJavaScriptExecutor)d).ExecuteScript("return location.search").Equals("?ExpandIDPath=/"));
            browser.Find(By.Id("togImg_/13"), "desktop", "tree").Click();             // + of Newsletters
            browser.Find(By.Id("nodeTxt_/13/14"), "desktop", "tree").Click();         // Mobile Store news

            browser.Wait(d => browser.Find(By.TagName("body"), "desktop", "details", "viewer").Text.Contains("New phones in March"));
        }

        [Fact]
        public void FileManagerNewFolderAppearsInItsTree()
        {
            string folder = Path.Combine(WebApplication.RepositoryRoot, "002_KenticoCMSCMSDesk", "src", "files", "BrowserMenuTest");
            try
            {
                browser.SignIn();
                browser.Driver.Navigate().GoToUrl(browser.Address + "cmsdesk/filemanager/filemanagerframeset.aspx");
                browser.Find(By.CssSelector("a[href='javascript:NewItem();'] img"), "header").Click();
                browser.Find(By.Id("radFolder"), "details").Click();
                browser.Find(By.CssSelector("#txtFolderName:not([disabled])"), "details").SendKeys("BrowserMenuTest");
                browser.Find(By.Id("btnOK"), "details").Click();

                Assert.Equal("BrowserMenuTest", browser.Find(By.Id("nodeTxt_/BrowserMenuTest"), "tree").Text);
            }
            finally
            {
                if (Directory.Exists(folder))
                {
                    Directory.Delete(folder);
                }
            }
        }
    }
}
