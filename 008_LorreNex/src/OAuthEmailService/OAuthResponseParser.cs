using Newtonsoft.Json.Linq;

namespace OAuthEmailService
{
	/// <summary>
	/// Reads the sign-in service's token reply (JSON); only the access token is used.
	/// </summary>
	public class OAuthResponseParser
	{
		public string AccessToken { get; private set; }

		public void Load(string json)
		{
			AccessToken = (string)JObject.Parse(json)["access_token"];
		}
	}
}
