/*
 * Builds SASL PLAIN client responses from a user name and password. On an empty challenge the
 * response is NUL, the UTF-8 user name, NUL, then the UTF-8 password, with nothing before the
 * first NUL. On a non-empty challenge the challenge bytes are returned unchanged.
 */
using System;
using System.Text;

namespace Licensing
{
	internal class PlainAuthMechanism : ISaslMechanism
	{
		private string userName;
		private string password;
		private bool isComplete = false;
		private byte separator = 0;

		public PlainAuthMechanism(string userName, string password)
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
				// Failures while building the response, such as a null user name or challenge,
				// come back wrapped in ExceptionText.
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
			isComplete = true;
			return result;
		}

		public bool IsComplete()
		{
			// Returns false on every call.
			bool flag = false;
			return flag;
		}
	}
}
