namespace ZalveZo.Tests
{
    using System;
    using System.Linq;

    /// <summary>
    /// The activation page (its own markup and code, served as Seats.aspx in the test site) started on the
    /// seats step, behind the licence check, with licensing data this test builds from the query string:
    /// seats=N and held=name@db,!name@db (! = disabled object).
    /// </summary>
    public class SeatsPage : Default
    {
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (IsPostBack) return;

            var data = new BravaVio.LicensingData { Serial = "TEST-SEATS", NumberOfLicenses = int.Parse(Request["seats"]), Type = BravaVio.LicensingMode.TimedACTUserLicense };
            foreach (var held in (Request["held"] ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var parts = held.TrimStart('!').Split('@');
                data.LicensedObjects.Add(new BravaVio.LicensedObject { Name = parts[0], DBName = parts[1], ID = Guid.NewGuid().ToString(), Type = BravaVio.LicensedObjectType.ACTUser, ForceDisable = held.StartsWith("!") });
            }
            Session["BravaVio.LicensingData"] = data;
            Wizard1.ActiveStepIndex = Wizard1.WizardSteps.IndexOf(stepManageUsers);
            ViewState["CurrentWizardStep"] = stepManageUsers.Name;
        }
    }
}
