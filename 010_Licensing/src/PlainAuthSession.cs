/*
 * Builds SASL PLAIN client responses: NUL, the UTF-8 user name, NUL, then the UTF-8 password for
 * an empty challenge, or the challenge bytes unchanged otherwise. After the first
 * EvaluateResponse, IsComplete reports true. Used with SaslTransport, this means SendStart sends
 * the initial response with Complete status, and Open skips its loop and waits for the peer's
 * Complete.
 */
using System;
using System.Text;

namespace Licensing
{
	internal class PlainAuthSession : ISaslMechanism
	{
		private string userName;

		private string password;

		private bool isComplete = false;

		private byte separator = 0;

		public PlainAuthSession(string userName, string password)
		{
			this.userName = userName;
			this.password = password;
		}

		public string GetMechanismName()
		{
			string text = "PLAIN";
			return text;
		}

		public bool HasInitialResponse()
		{
			bool flag = true;
			return flag;
		}

		public byte[] EvaluateResponse(SaslStatus status, byte[] challenge)
		{
			ItemList<byte> response = new ItemList<byte>();
			try
			{
				if (challenge.Length == 0)
				{
					// With user "ab" and password "c" the response is 00 61 62 00 63.
					response.Add(separator);
					byte[] bytes = Encoding.UTF8.GetBytes(userName);
					foreach (byte item in bytes)
					{
						response.Add(item);
					}
					response.Add(separator);
					bytes = Encoding.UTF8.GetBytes(password);
					foreach (byte item2 in bytes)
					{
						response.Add(item2);
					}
				}
				else
				{
					foreach (byte item3 in challenge)
					{
						response.Add(item3);
					}
				}
			}
			catch (Exception innerException)
			{
				// Failures while building the response, such as a null user name or challenge, are
				// wrapped in ExceptionText.
				throw new ExceptionText(innerException);
			}
			int index = 0;
			// Copies the collected bytes into an array of exactly their count.
			byte[] result = new byte[response.Count()];
			ItemEnumerator<byte> enumerator = response.GetEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					byte current = enumerator.Current;
					result[index++] = current;
				}
			}
			finally
			{
				if (enumerator != null)
				{
					((IDisposable)enumerator).Dispose();
				}
			}
			// Once one evaluation finishes, IsComplete returns true and stays true.
			isComplete = true;
			return result;
		}

		public bool IsComplete()
		{
			bool result = isComplete;
			return result;
		}
	}
}
