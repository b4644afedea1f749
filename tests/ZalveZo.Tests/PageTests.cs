/*
 * Drives the activation wizard over HTTP, with one PageServer shared by all tests in the class.
 * Each test opens its own Browser and so its own session. Tests on Default.aspx start at the
 * wizard's first step. Seats opens Seats.aspx on the seats step, with licensing data taken from
 * its query. The helpers post the values a click would send: Add sends the chosen user and the Add
 * button, Select raises the grid's postback for a row, and Delete sends the Delete button.
 */
namespace ZalveZo.Tests
{
    using System;
    using System.Text;
    using Xunit;

    public class PageTests : IClassFixture<PageServer>
    {
        /// <summary>
        /// This is the posted name of the Next button on the key step.
        /// </summary>
        const string Next = "Wizard1$StepNavigationTemplateContainerID$StepNextButton";
        readonly PageServer server;

        public PageTests(PageServer server) { this.server = server; }

        /// <summary>
        /// For example, "seats=2&amp;held=Allison@ActDemo" gives two licences with one seat held by
        /// Allison.
        /// </summary>
        Browser Seats(string query) => new Browser(server.BaseUrl + "Seats.aspx?" + query);

        static Browser Add(Browser page, string user) => page.Post("Wizard1$cbUsers", user, "Wizard1$btnAdd", "Add");

        /// <summary>
        /// The grid's select postback names the grid as event target and passes "Select$" plus the
        /// row index, so row 0 is the first data row.
        /// </summary>
        static Browser Select(Browser page, int row) => page.Post("__EVENTTARGET", "Wizard1$GridView1", "__EVENTARGUMENT", "Select$" + row);

        static Browser Delete(Browser page) => page.Post("Wizard1$btnDelete", "Delete");

        [Fact]
        public void Open_ShowsTitleTrialStateDaysLeftPurchaseLinkAndLoadsUsers()
        {
            var page = new Browser(server.BaseUrl + "Default.aspx");

            Assert.Matches("<title>\\s*PrinoLio! Activation\\s*</title>", page.Html);
            Assert.Equal("Welcome to the PrinoLio! activation wizard.", page.Text("Wizard1_lblWelcome"));
            Assert.Equal("Trial mode", page.Text("Wizard1_lblTrialMode"));
            Assert.Equal("You have 0 days left in your subscription.", page.Text("Wizard1_lblDaysLeft"));
            Assert.Contains("href=\"https://www.example.com/\"", page.Html);
            // The active users fill the drop-down of the seats step, kept in the page's view state.
            string viewState = Encoding.UTF8.GetString(Convert.FromBase64String(System.Text.RegularExpressions.Regex.Match(page.Html, "id=\"__VIEWSTATE\" value=\"([^\"]*)\"").Groups[1].Value));
            Assert.Contains("Chris", viewState);
            Assert.Contains("Juliette", viewState);
        }

        [Fact]
        public void NextWithEmptyOrRefusedKey_AlertsAndStaysOnTheKeyStep()
        {
            // The first post moves from the start step to the key step.
            var page = new Browser(server.BaseUrl + "Default.aspx").Post("Wizard1$StartNavigationTemplateContainerID$StartNextButton", "Next");

            // A key of only a space gets the cancel alert, and the key box is still on the page.
            page.Post("Wizard1$tbLicenseKey", " ", Next, "Next");
            Assert.Equal("Operation Cancelled", page.Alert);
            Assert.Contains("Wizard1_tbLicenseKey", page.Html);

            page.Post("Wizard1$tbLicenseKey", "MADE-UP-KEY", Next, "Next");
            Assert.Equal("The license key MADE-UP-KEY appears to be invalid. Please try again.", page.Alert);
            Assert.Contains("Wizard1_tbLicenseKey", page.Html);
        }

        [Fact]
        public void AddUser_ThenSelectAndDeleteTheRow()
        {
            // The held Allison seat plus the added Juliette seat give two rows and 2 used
            // licences.
            var page = Add(Seats("seats=2&held=Allison@ActDemo"), "Juliette");
            Assert.Equal(2, page.Rows.Count);
            Assert.StartsWith("Juliette|8b1a9953-c461-4a3b-9d5e-000000000003|ActDemo", page.Rows[1]);
            Assert.Equal("2", page.Text("Wizard1_lblUsedLicenses"));

            // Deleting row 0, which is Allison's, leaves only Juliette and 1 used licence.
            Delete(Select(page, 0));
            Assert.Equal(new[] { "Juliette|8b1a9953-c461-4a3b-9d5e-000000000003|ActDemo" }, page.Rows);
            Assert.Equal("1", page.Text("Wizard1_lblUsedLicenses"));
        }

        [Fact]
        public void Finish_RegistrationRefused_CouldNotBeActivated()
        {
            var page = Add(Seats("seats=1"), "Chris").Post("Wizard1$FinishNavigationTemplateContainerID$FinishButton", "Finish");

            // The licence-server stand-in refuses the registration (a transport error would add "Error: ...").
            Assert.Equal("The license could not be activated.", page.Alert);
            Assert.Contains("Wizard1_btnAdd", page.Html);
        }

        [Fact]
        public void FreeSeats_DisabledObjectsTakeNone_AndAddIsRefusedWhenNoneIsFree()
        {
            // With 2 seats, the disabled Former, Juliette and the added Chris give 3 rows but only
            // 2 used, because the disabled object takes no seat. Both seats are then taken, so
            // adding Allison leaves 3 rows.
            var page = Add(Seats("seats=2&held=!Former@ActDemo,Juliette@ActDemo"), "Chris");
            Assert.Equal(3, page.Rows.Count);
            Assert.Equal("2", page.Text("Wizard1_lblUsedLicenses"));

            Add(page, "Allison");
            Assert.Equal(3, page.Rows.Count);
        }

        [Fact]
        public void DuplicateUserPerDatabase_IsRefusedIgnoringCase()
        {
            // The held "chris@ACTDEMO" blocks adding Chris to ActDemo even though the case
            // differs. The grid keeps the held row and Juliette.
            var page = Add(Add(Seats("seats=3&held=chris@ACTDEMO"), "Juliette"), "Chris");

            Assert.Equal("The user Chris has already been activated for the database ActDemo.", page.Alert);
            Assert.Equal(2, page.Rows.Count);
        }

        [Fact]
        public void EmptyGrid_ShowsOnePlaceholderRow_WhichDeleteLeaves()
        {
            // After Chris is added and deleted, the grid shows one row whose three cells are
            // empty, read as "||". Deleting that row again changes nothing and leaves 0 used.
            var page = Delete(Select(Add(Seats("seats=1"), "Chris"), 0));
            Assert.Equal(new[] { "||" }, page.Rows);

            Delete(Select(page, 0));
            Assert.Equal(new[] { "||" }, page.Rows);
            Assert.Equal("0", page.Text("Wizard1_lblUsedLicenses"));
        }
    }
}
