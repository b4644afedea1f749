/*
 * Bootstraps an SMS add-in as a singleton. The constructor reads debug and test flags from app
 * config, stores the library and provider, and publishes itself through the static instance. It
 * then loads user settings from a file and fills a missing email and region from the current user.
 * Finally it passes credentials to the provider, prepares a square-bracket text merge and attaches
 * handlers to a background validator. GetMySMSRegion prefers a stored per-user "Region" property
 * and otherwise maps the contact's country through CountryToGateway. isStarted decides whether
 * AfterStarting removes the Get Started menu item.
 */
using System;
using System.Linq;
using Act.Framework;
using Act.Framework.Users;
using Act.Framework.Activities;
using Act.Framework.Events;
using Act.Framework.SearchPatterns;
using Act.Framework.AccessControl;
using IxviVex.Properties;
using Act.UI.Toolkit;
using IxviVex.SMS;
using IxviVex.Library;
using Act.Framework.Specifications;
using System.ComponentModel;
using System.Diagnostics.Eventing.Reader;
using System.Windows;
using IxviVex.SMSApplication;
using Act.Framework.Contacts;
using System.Net.Http;
using IxviVex.SMSLibrary;
using Act.Framework.Access;
using Act.UI.Email;
using System.Windows.Forms;
using Act.UI;
using System.Configuration;
using Act.Framework.Access.Authorisation;
using Act.Framework.Histories;

namespace IxviVex.SMS
{
          // patterns:WeGotThemSingletonApplication
    partial class PrinoLioDesktop //uses the singleton design pattern
    {
        public static Boolean atInstall = false;

        /// <summary>
        /// Static flags shared by all code; the constructor overwrites both from app config each
        /// time an instance is built.
        /// </summary>
        public static Boolean debugMode = false;
        public static Boolean testMode = false;

        /// <summary>
        /// Menu root that AfterStarting extends with "/SMSGetStarted" to find the item it removes.
        /// </summary>
        public static String mnuRootUri = ActUI.URN_Menu;

        #region singleton pattern

        /// <summary>
        /// Assigned in the constructor, so each new construction replaces the previously published
        /// instance.
        /// </summary>
        public static PrinoLioDesktop instance { get; set; }

        #endregion

        public IxviVex.Properties.Settings applicationSettings = Properties.Settings.Default;//system level inner static settings
        public SMSProvider smsProvider { get; set; }//made global so covers session
        public Settings settings { get; set; }//user account and main settings
        public String settingsFilename { get; set; }
        public ActLibrary al { get; set; }//not in facility so that any class can access the library

        public TextMerge mailMerge { get; set; }


        private Guid? smsAccountId { get; set; }
        private Act.Framework.Activities.ActivityType smsActivityType { get; set; }

        private HistoryType sentHistoryType { get; set; }
        private HistoryType replyHitoryType { get; set; }
        private HistoryType alertHistoryType { get; set; }
        private HistoryType errorHistoryType { get; set; }


        private System.Timers.Timer autoreplies_timer { get; set; }

        private Boolean? validToSent = false;
        private string invalidityMessage = "";

        private System.ComponentModel.BackgroundWorker accountValidator;//validation must be done in the background to allow UI to initialise capturing any exceptions

        private System.ComponentModel.BackgroundWorker bgwReplies;
        private ProgressForm prgReplies = null;


        /// <feature level="minor">
        /// Singleton constructor initialising variables with appconfig settings where possible
        /// </feature>
        /// <intent>
        /// Bootstrap the add-in and load:
        ///      configration from stored disk settings
        ///      license and valid rights to user reply capabilties
        ///      appconfig data
        /// </intent>

        public PrinoLioDesktop(ActLibrary actLibrary, SMSProvider provider)

        {

            // bool.TryParse assigns false to the out field when the setting is missing or
            // unparsable, so either flag is true only for a parsable "true" value.
            bool.TryParse(System.Configuration.ConfigurationManager.AppSettings["DebugMode"], out PrinoLioDesktop.debugMode);
            bool.TryParse(System.Configuration.ConfigurationManager.AppSettings["TestMode"], out PrinoLioDesktop.testMode);

            al = actLibrary;
            // Published before settings are loaded; isStarted treats a null settings object as not
            // started.
            instance = this;




            this.smsProvider = provider;
            // Called before Settings.Load, which reads settingsFilename.
            this.setConfigurationFilename();

            Boolean succeeded;

            // patterns:ConfigurationVsUserSettings
                // load config from file
                settings = Settings.Load(settingsFilename, out succeeded);


            // A blank stored email falls back to the current user's contact "Email" field, with ""
            // passed as the default.
            if (String.IsNullOrWhiteSpace(settings.emailAddress))
            {
                settings.emailAddress = al.Contacts.getField_String(al.actfwk.CurrentUser.Contact, "Email", null, "");
            }


            if (String.IsNullOrWhiteSpace(settings.location))
            {
                // May leave location null when neither a stored region nor a mappable country
                // exists.
                settings.location = GetMySMSRegion();
            }


            setHistoryTypes(out String msg);


            // Runs after loading and defaulting, so the provider receives the key and secret from
            // the loaded settings.
            smsProvider.SetCredentials(settings.key, settings.GetSecret());


            mailMerge = new TextMerge(al);

            // Merge fields are written in square brackets, with ':' separating the parts of a
            // field name.
            mailMerge.UseSquareBrackets();

            mailMerge.FieldSeparator = ':';


            autoRefreshRouteCount();


            checkValidity(out string msgOut);


            // Handlers are attached here; nothing in this constructor starts the worker.
            accountValidator = new System.ComponentModel.BackgroundWorker();
            accountValidator.DoWork += new DoWorkEventHandler(AccountValidator_DoWork);
            accountValidator.RunWorkerCompleted += new RunWorkerCompletedEventHandler(AccountValidator_RunWorkerCompleted);

        }





        // patterns:AsyncRunningProgress

        private void AccountValidator_RunWorkerCompleted(object sender,
            RunWorkerCompletedEventArgs e)
        {

        }

        void AccountValidator_DoWork(object sender, DoWorkEventArgs e)
        {

        }







        /// <summary>
        /// Returns true when either inTrial or isActivated is true; null settings, or both flags
        /// null or false, give false. Example: inTrial null and isActivated true returns true.
        /// </summary>
        public Boolean isStarted()
        {
            if (settings != null)
            {
                if (settings.inTrial != null && settings.inTrial == true)
                {
                    return (true);
                }

                if (settings.isActivated != null && settings.isActivated == true)
                {
                    return (true); //cannot start if there is no valid account(s)
                }

                return (false);

            }



            return(false);

        }




        /// <summary>
        /// The "Get Started" menu item under mnuRootUri is removed only once the add-in counts as started.
        /// </summary>
        public void AfterStarting()
        {
            // When the add-in is not started, the Get Started item stays in the menu.
            if (this.isStarted())
            {

                    ActUI actUI = new ActUI(GetActApplication());

                    actUI.RemoveMenuItem(PrinoLioDesktop.mnuRootUri + "/SMSGetStarted", null);

            }
        }




        /// <summary>
        /// A non-blank "Region" property is returned as stored; otherwise the region is derived
        /// from the user's contact country, which can yield null.
        /// </summary>
        public String GetMySMSRegion()
        {
            String regionOut = null;



            // The property is read for the current user's id, so each user keeps a separate
            // region.
            String region = (String)al.actfwk.CurrentUser.GetPropertyValue("Region", al.actfwk.CurrentUser.UserId);





            Boolean noRegionDefined = false;

            if (string.IsNullOrWhiteSpace(region))
            {
                noRegionDefined = true;
            }

            if (noRegionDefined)
            {

                Contact currUserContact = (Contact)al.actfwk.CurrentUser.Contact;




                try
                {
                    // Any exception while reading the "CityCountry" field is caught and yields
                    // null. Example: "Italy" maps to "Mobileeurope".
                    regionOut = CountryToGateway(al.actfwk.Contacts.GetContactFieldDescriptor("CityCountry").GetValue(currUserContact) as String);

                }
                catch
                {
                    regionOut = null;
                }




            }

            else
            {
                regionOut = (String)region;

            }


            return (regionOut);

        }




        public void SetMySMSRegion(String region)
        {

            // Writes the property that GetMySMSRegion reads first, so later reads skip the country
            // mapping.
            this.al.actfwk.CurrentUser.SetPropertyValue("Region", al.actfwk.CurrentUser.UserId, region);



        }






        /// <summary>
        /// Matching ignores case through ToLower. Blank input and unlisted countries return null.
        /// </summary>
        public static String CountryToGateway(String actCountry)

        {

            String regionOut = null;

            if (String.IsNullOrWhiteSpace(actCountry))

            {

                return (regionOut);

            }


            switch (actCountry.ToLower())
            {

                case "albania":
                case "cyprus":
                case "finland":
                case "germany":
                case "greece":
                case "ireland":
                case "lithuania":

                    // Returns the caller's original text, not the lowered form. For example,
                    // "GERMANY" returns "GERMANY".
                    regionOut = actCountry;
                    break;


                case "france":
                case "liechtenstein":

                    // Example: "FRANCE" lowers to "france" and returns "Vodafone".
                    regionOut = "Vodafone";
                    break;


                case "austria":
                case "brussels":
                case "estonia":
                case "italy":
                case "latvia":

                    regionOut = "Mobileeurope";
                    break;


                case "andorra":

                    regionOut = "Gateway";
                    break;


                default:
                    regionOut = null;
                    break;

            }


            return (regionOut);


        }



    }



}
