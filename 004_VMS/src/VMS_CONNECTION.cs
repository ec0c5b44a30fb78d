/*
 * Sends card inquiries and top-ups to a REST point-of-sale API and turns each JSON reply into a
 * "valid;message" string. Callers set the public fields first; each method returns null unless
 * PASSWORT matches the fixed value, then builds a fresh client for that call.
 */
using System;
using RestSharp;
using Newtonsoft.Json;

namespace VMS
{
	/// <summary>
	/// Defaults report failure until the reply's JSON overwrites them.
	/// </summary>
	class Content
	{
		public bool valid;
		public string message;
		public Content()
        {
			this.valid = false;
			this.message = "Möglicher Netzerwerkfehler.";
		}
	}

	public class VMS_CONNECTION
	{
		/// <summary>
		/// Endpoint paths are appended directly, giving URL + "inquire/" + CARDNUMBER.
		/// </summary>
		public string URL = "https://pos-api.example/api/pos/"; // abschliessender / wichtig!
		public string BEARERTOKEN = "YOUR_BEARER_TOKEN";
		public string CARDNUMBER = "";
		public string AMOUNT = "";
		public string CURRENCY = "CHF";
		public string PASSWORT = "";

		readonly string passwd = "YOUR_PASSWORD";

		RestClient client;

		public string Inquire()
        {
			if(PASSWORT != passwd)
				return null;

			client = new RestClient(URL + "inquire/"+CARDNUMBER);
			// A timeout of -1 makes the call wait without a limit.
			client.Timeout = -1;
			var request = new RestRequest(Method.GET);
			request.AddHeader("Authorization", String.Format("Bearer {0}",BEARERTOKEN));
			IRestResponse response = client.Execute(request);
			Content result = new Content();
			// An empty body, or one that is no JSON such as an error page, keeps the default Content,
			// giving "False;Möglicher Netzerwerkfehler.".
			if (response.Content != "")
			{
				try
				{
					result = JsonConvert.DeserializeObject<Content>(response.Content);
				}
				catch (JsonException)
				{
				}
			}
				return result.valid.ToString() + ";" + result.message;
		}

		public string Topup()
        {
			if (PASSWORT != passwd)
				return null;

			client = new RestClient(URL + "topup/" + CARDNUMBER);
			client.Timeout = -1;
			var request = new RestRequest(Method.POST);
			request.AddHeader("Authorization", String.Format("Bearer {0}", BEARERTOKEN));
			request.RequestFormat = DataFormat.Json;
			// Amount goes as a string, e.g. {"amount":"10.00","currency":"CHF"}.
			request.AddJsonBody(new { amount = AMOUNT, currency = CURRENCY });
			IRestResponse response = client.Execute(request);
			Content result = new Content();
			if (response.Content != "")
			{
				try
				{
					result = JsonConvert.DeserializeObject<Content>(response.Content);
				}
				catch (JsonException)
				{
				}
			}
				// The flag prints as "True" or "False", e.g. "True;OK".
				return result.valid.ToString() + ";" + result.message;
		}
	}
}
