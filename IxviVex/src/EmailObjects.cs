/*
 * Defines plain data types for an embedded email item, mail server settings and an outgoing
 * message, and posts messages to a web endpoint. SendEmail_ViaApi picks a product Guid, turns it
 * into a Base64 token for the Authorization header, serializes an EmailObject to JSON and posts
 * it. Its returned string is empty on success.
 */
using Act.UI;
using Act.UI.Email;
using Newtonsoft.Json;
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;

namespace IxviVex
{
  public class EmailEmbeddedItem
  {
    public string Filename { get; set; }

    public string cId { get; set; }
  }

  public class EmailServer
  {
    public static int smtpPort = 25;

    public static int sslPort = 443;

    public static int tslPort = 587;

    public string serverName { get; set; }

    public int port { get; set; }

    public bool useSSLTSL { get; set; }

    public string serverAccountName { get; set; }

    public string serverPassword { get; set; }
  }

  public class EmailObject
  {
    public string To { get; set; }

    public string Subject { get; set; }

    public string BodyText { get; set; }
  }


  internal class EmailApi
  {
    public static System.Guid getCurrentAssemblyGuid()
    {
      return new System.Guid(HiddenStrings.StringTable.GetString(4684));
    }

    public static async Task<string> SendEmail_ViaApi(string _To, string _Subject, string _BodyText, string productId)
    {
      // An empty, null or whitespace productId falls back to the assembly Guid, while a non-empty
      // string that is not a Guid makes the Guid constructor throw.
      System.Guid productGuid = string.IsNullOrWhiteSpace(productId) ? EmailApi.getCurrentAssemblyGuid() : new System.Guid(productId);
      using (HttpClient client = new HttpClient())
      {
        string url = HiddenStrings.StringTable.GetString(77256);
        // The token is the Guid's hyphenated text, encoded with the system default code page and
        // then converted to Base64.
        string token = System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(productGuid.ToString()));

        client.DefaultRequestHeaders.Accept.Clear();
        client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue(HiddenStrings.StringTable.GetString(77346)));
        client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue(HiddenStrings.StringTable.GetString(77382), token);

        EmailObject email = new EmailObject();
        email.To = _To;
        email.Subject = _Subject;
        email.BodyText = _BodyText;
        string json = JsonConvert.SerializeObject(email);

        HttpResponseMessage response = client.PostAsync(url, new StringContent(json, System.Text.Encoding.UTF8, HiddenStrings.StringTable.GetString(77396))).Result;
        string responseBody = response.Content.ReadAsStringAsync().Result;

        // A non-success status returns the serialized request JSON instead of an empty string, so
        // a non-empty result means the post failed.
        if (response.IsSuccessStatusCode)
        {
          return "";
        }

        return json;
      }
    }
  }
}
