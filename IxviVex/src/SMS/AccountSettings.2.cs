/*
 * Carries an account's settings as plain settable properties: credential and connection strings,
 * contact details, and trial state. The constructor fills in a few flag defaults, and isTrial is
 * computed from the other values rather than stored.
 */
using System;

namespace IxviVex.SMS
{
  public class AccountSettings
  {
    public string error { get; set; }
    public string mmKey { get; set; }
    public string mmSecret { get; set; }
    public string actUrl { get; set; }
    public string actSerial { get; set; }

    public Guid? actUserId { get; set; }
    public string actUser { get; set; }
    public string actPass { get; set; }
    public string actDbName { get; set; }
    public string actServer { get; set; }

    public Guid? id { get; set; }
    public bool? isActive { get; set; }
    public bool? processReplies { get; set; }
    public string company { get; set; }
    public string contact { get; set; }
    public string email { get; set; }
    public string phone { get; set; }
    public string location { get; set; }
    /// <summary>
    /// Returns true only when mmKey is null or whitespace, mmSecret is null or empty, and either
    /// isNFA is true or trialExpiry is set; a whitespace-only secret counts as present. Any
    /// non-blank key gives false, and the result is never null.
    /// </summary>
    public bool? isTrial
    {
      get
      {
        if
        (
          String.IsNullOrWhiteSpace(mmKey) == true
          &&
          String.IsNullOrEmpty(mmSecret) == true
        )
        {
          if ( isNFA == true ) return true;
          if ( trialExpiry != null ) return true;
        }
        return false;
      }
    }

    public bool? isNFA { get; set; }
    public bool? isTrialAvailable { get; set; }
    public DateTime? trialStart { get; set; }
    public DateTime? trialExpiry { get; set; }
    public int? trialCredits { get; set; }
    public string trialStatus { get; set; }
    public string trialToken { get; set; }

    /// <summary>
    /// Sets defaults for four flags; the other nullable flags stay null.
    /// </summary>
    public AccountSettings()
    {
      isActive = true;
      processReplies = true;
      isNFA = false;
      isTrialAvailable = false;
    }
  }
}
