/*
 * Checks through an AddInHost that startup leaves the add-in initialized, with the hidden CRM
 * Tools message and a sync action in place. It also checks that the Explorer ribbon's buttons and
 * logging group behave, and that the inspector ribbons change with the host's Outlook version.
 */
using System.Linq;
using System.Xml.Linq;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Outlook;
using Xunit;

namespace CrmSynchAddIn.Tests
{
    public class StartupTests
    {
        [Fact]
        public void StartupInitializesAndCreatesTheProfileMessage()
        {
            using (var host = new AddInHost())
            {
                Assert.True((bool)AddInHost.Get(host.Connect, "Initialized"));
                Assert.NotNull(host.HiddenItems(OlDefaultFolders.olFolderInbox).Item("CRM Tools"));
                Assert.NotNull(host.Connect.SynchAction);
                // The trace line shows that startup ran to its end; the flag alone would not show
                // that.
                Assert.Contains("Connect.Startup (initialization complete)", AddInHost.TraceLog());
            }
        }

        [Fact]
        public void ExplorerRibbonButtonsHaveLabelsAndTheLoggingGroupWaitsForCredentials()
        {
            using (var host = new AddInHost())
            {
                var xml = XDocument.Parse(host.Connect.GetCustomUI("Microsoft.Outlook.Explorer"));
                var buttons = xml.Descendants().Where(e => e.Name.LocalName == "button").ToList();
                // The ids are compared in order, so reordering, adding or removing a button in the
                // Explorer XML fails here.
                Assert.Equal(new[] { "Synch", "Configuration", "ViewLog", "Support", "About" }, buttons.Select(b => (string)b.Attribute("id")));
                foreach (var button in buttons)
                {
                    Assert.Equal("ButtonClick", (string)button.Attribute("onAction"));
                    Assert.False(string.IsNullOrEmpty(host.Connect.GetLabel(new RibbonControl((string)button.Attribute("id")))));
                    Assert.True(host.Connect.GetEnabled(new RibbonControl((string)button.Attribute("id"))));
                }

                // GetVisible is asked again after both credentials are set, so its answer is
                // worked out on each call from Globals and not fixed at startup.
                Assert.False(host.Connect.GetVisible(new RibbonControl("CRMtoolGroup")));
                Globals.UserName = "alice";
                Globals.Password = "secret";
                Assert.True(host.Connect.GetVisible(new RibbonControl("CRMtoolGroup")));
            }
        }

        [Fact]
        public void InspectorRibbonsDependOnTheOutlookVersion()
        {
            string read14, read12;
            // Each host is disposed before the next one is built, so the two versions never run
            // side by side.
            using (var host = new AddInHost("14"))
                read14 = host.Connect.GetCustomUI("Microsoft.Outlook.Mail.Read");
            using (var host = new AddInHost("12"))
            {
                read12 = host.Connect.GetCustomUI("Microsoft.Outlook.Mail.Read");
                Assert.Contains("CRMtoolSendAndLog", host.Connect.GetCustomUI("Microsoft.Outlook.Mail.Compose"));
                // An inspector type with no ribbon of its own gets an empty string back, not null.
                Assert.Equal("", host.Connect.GetCustomUI("Microsoft.Outlook.Contact"));
            }
            Assert.Contains("2009/07/customui", read14);
            Assert.Contains("2006/01/customui", read12);
            Assert.Contains("CRMtoolLogMessage", read12);
        }
    }
}
