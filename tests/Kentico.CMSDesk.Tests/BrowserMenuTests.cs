using System;
using System.IO;
using System.Threading;
using Kentico.TestHost;
using OpenQA.Selenium;
using OpenQA.Selenium.Chrome;
using OpenQA.Selenium.Interactions;
using Xunit;

namespace Kentico.CMSDesk.Tests
{
    /// <summary>
    /// The desk's section menus in headless Chromium.
    /// </summary>
    public class BrowserMenuTests
    {
        [Fact]
        public void FileManagerNewFolderAppearsInItsTree()
        {
            string folder = Path.Combine(WebApplication.RepositoryRoot, "002_KenticoCMSCMSDesk", "src", "files", "BrowserMenuTest");
            ChromeOptions options = new ChromeOptions { BinaryLocation = "/usr/bin/chromium" };
            options.AddArguments("--headless", "--no-sandbox", "--disable-gpu", "--no-first-run", "--disable-background-networking", "--disable-component-update", "--disable-sync");
            using (ChromeDriver browser = new ChromeDriver(ChromeDriverService.CreateDefaultService("/usr/bin", "chromedriver"), options))
            {
                try
                {
                    string address = WebApplication.Start("002_KenticoCMSCMSDesk", true).Listen();
                    browser.Manage().Timeouts().ImplicitWait = TimeSpan.FromSeconds(10);
                    browser.Navigate().GoToUrl(address + "cmsdesk/logon.aspx");
                    browser.FindElement(By.Name("LogonForm1$ctl01")).SendKeys("administrator");
                    browser.FindElement(By.Name("LogonForm1$btnSubmit")).Click();
                    browser.FindElement(By.Name("header"));
                    browser.Navigate().GoToUrl(address + "cmsdesk/filemanager/filemanagerframeset.aspx");

                    browser.SwitchTo().Frame("header");
                    new Actions(browser).MoveToElement(browser.FindElement(By.CssSelector("a[href='javascript:NewItem();'] img"))).Perform();
                    Thread.Sleep(500);
                    browser.FindElement(By.CssSelector("a[href='javascript:NewItem();'] img")).Click();
                    browser.SwitchTo().DefaultContent().SwitchTo().Frame("details");
                    browser.FindElement(By.Id("radFolder")).Click();
                    browser.FindElement(By.CssSelector("#txtFolderName:not([disabled])")).SendKeys("BrowserMenuTest");
                    browser.FindElement(By.Id("btnOK")).Click();

                    browser.SwitchTo().DefaultContent().SwitchTo().Frame("tree");
                    Assert.Equal("BrowserMenuTest", browser.FindElement(By.Id("nodeTxt_/BrowserMenuTest")).Text);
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
}
