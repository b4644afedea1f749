/*
 * Two static lookups turn a region code into an address: one for the messaging web service and one
 * for the support page. Both replace the region with "AU" when atInstall is set, before any other
 * check. The messaging lookup then checks debugMode and testMode ahead of its regional switch.
 * Unknown codes, null and "RESTOREDB" all get a default address.
 */
using Act.Framework;
using System.Windows;
using System.Windows.Forms;
using Microsoft.Win32;
using Newtonsoft.Json.Serialization;
using Newtonsoft.Json;
using System.Runtime.CompilerServices;

namespace IxviVex.SMS
{
    partial class PrinoLioDesktop
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetPrinoLioUrl(string region)
        {
            string url = null;
            // This override runs before the debug and test checks, so during install region is
            // never empty and those branches never return null.
            if (atInstall)
            {
                region = "AU";
            }
            // debugMode is checked before testMode, so with both set the AU test endpoint is
            // returned.
            if (debugMode)
            {
                // An empty or null region gives null here, whereas the regional switch below would
                // give the default address.
                if (string.IsNullOrEmpty(region))
                {
                    return null;
                }
                return "https://apitest.au.textgateway.example/WebServices/MessagingServices.asmx";
            }
            if (testMode)
            {
                if (string.IsNullOrEmpty(region))
                {
                    return null;
                }
                return "https://apitest.nz.textgateway.example/WebServices/MessagingServices.asmx";
            }
            // A null region matches no case and falls to default.
            switch (region)
            {
                case ("AU"):
                case ("APP"):
                    url = "https://api.au.textgateway.example/WebServices/MessagingServices.asmx";
                    break;
                case ("EU"):
                case ("AP1"):
                case ("ES"):
                case ("IT"):
                case ("BR"):
                    // This group gets a bare base address, without the service path that the other
                    // cases carry.
                    url = "https://api-eu.textgateway.example/";
                    break;
                case ("NZ"):
                    url = "https://api.nz.textgateway.example/WebServices/MessagingServices.asmx";
                    break;
                case ("WS"):
                    url = "http://ws.textgateway.example/WebServices/MessagingServices.asmx";
                    break;
                case ("DDI"):
                    // DDI shares the AU host but points at a different service path.
                    url = "https://api.au.textgateway.example/api/DataMigration/MigrationService";
                    break;
                case "RESTOREDB":
                default:
                    url = "https://api.textgateway.example/WebServices/MessagingServices.asmx";
                    break;
            }
            return url;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetActPhoneSupportUrl(string region)
        {
            string url = null;
            // No debug or test branches follow, so those flags never change the support address.
            if (atInstall)
            {
                region = "AU";
            }
            switch (region)
            {
                case ("AU"):
                case ("APP"):
                    url = "http://support.textgateway.example/app/support/index_nolicence.aspx";
                    break;
                case ("EU"):
                case ("AP1"):
                case ("ES"):
                case ("IT"):
                case ("BR"):
                // Here NZ shares the international page, though the messaging lookup gives NZ its
                // own endpoint.
                case ("NZ"):
                    url = "http://support-intl.textgateway.example/app/support/index_nolicence.aspx";
                    break;
                case ("WS"):
                case ("DDI"):
                    url = "http://support.textgateway.example/WSDESKTOP/sms-messages-support.aspx";
                    break;
                case "RESTOREDB":
                // Unknown codes and null also land here.
                default:
                    url = "http://support.textgateway.example/support/index_nolicence.aspx";
                    break;
            }

            return url;
        }
    }
}
