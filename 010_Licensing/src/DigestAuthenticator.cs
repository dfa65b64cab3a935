/*
 * Builds HTTP Digest authentication headers by combining a parsed server challenge with the
 * caller's credentials and request. The expected order is SetCredentials and SetRequest, then
 * ParseChallenge, then BuildAuthorization for each request. BuildAuthorization raises the shared
 * nonce count before it calls ComputeResponse, so the nc value sent and the one hashed agree.
 * ClearChallenge drops only challenge state, while Reset also forgets the credentials and the
 * request.
 */
using System;

namespace Licensing
{
    internal sealed class DigestAuthenticator
    {
        private string realm = "";
        private string qop = "";
        private string nonce = "";
        private string opaque = "";
        private string algorithm = "";
        private string clientNonce = "";
        /// <summary>
        /// BuildAuthorization increments this before use, so the first header after a challenge
        /// carries a count of 1.
        /// </summary>
        private int nonceCount = 0;
        private string userName = "";
        private string password = "";
        private string uri = "";
        private string method = "";
        private byte[] body = new byte[0];

        public DigestAuthenticator()
        {
            // Reset goes through ClearChallenge, so a new instance starts with algorithm "MD5"
            // rather than empty.
            Reset();
        }

        public void ClearChallenge()
        {
            realm = "";
            qop = "";
            nonce = "";
            opaque = "";
            algorithm = "MD5";
            clientNonce = "";
            nonceCount = 0;
        }

        public void Reset()
        {
            ClearChallenge();
            userName = "";
            password = "";
            uri = "";
            method = "";
            body = new byte[0];
        }

        public void SetCredentials(string user, string pass)
        {
            userName = user;
            password = pass;
        }

        public void SetRequest(string requestMethod, string requestUri, byte[] requestBody)
        {
            method = requestMethod;
            uri = requestUri;
            body = requestBody;
            // A null body becomes an empty array, so the auth-int branch of ComputeResponse always
            // has bytes to hash.
            if (body == null)
                body = new byte[0];
        }

        public void ParseChallenge(string challenge)
        {
            // Clearing first makes any parameter missing from the new challenge read as empty
            // instead of keeping the previous value.
            ClearChallenge();
            qop = GetParameter(challenge, "qop");
            algorithm = GetParameter(challenge, "algorithm");
            if (algorithm.Length == 0)
                algorithm = "MD5";
            realm = GetParameter(challenge, "realm");
            nonce = GetParameter(challenge, "nonce");
            opaque = GetParameter(challenge, "opaque");
            // The qop value is passed through StringUtil.Y with a comma, and the first resulting
            // option equal to auth or auth-int is kept. If none matches, qop stays empty and the
            // response is hashed without count, client nonce and qop.
            if (qop.Length > 0)
            {
                string[] options = StringUtil.Y(qop, ",", true);
                qop = "";
                for (int i = 0; i < options.Length; i++)
                {
                    if (options[i].Equals("auth") || options[i].Equals("auth-int"))
                    {
                        qop = options[i];
                        break;
                    }
                }
            }
            if (qop.Length > 0 && !clientNonce.StartsWith("*"))
            {
                // The client nonce is built from every challenge field plus the current time in
                // milliseconds and then hashed, so each challenge gets a fresh value, and the
                // count restarts with it.
                clientNonce = qop + algorithm + realm + nonce + opaque + ArrayUtilities.GetCurrentMillis();
                clientNonce = Hash(6, clientNonce);
                nonceCount = 0;
            }
        }

        public string ComputeResponse()
        {
            // hashType stays -1 unless the algorithm starts with MD5; both MD5 and MD5-sess use
            // type 6.
            int hashType = -1;
            string cnonce = clientNonce;
            if (cnonce.StartsWith("*"))
            {
                cnonce = StringUtil.qq(cnonce, 1);
            }
            string ha1 = "";
            if (algorithm.StartsWith("MD5"))
            {
                hashType = 6;
                ha1 = userName + ":" + realm + ":" + password;
                // For MD5-sess the first value becomes hash(user:realm:password):nonce:cnonce,
                // which is then hashed again below like the plain form.
                if (algorithm.Equals("MD5-sess"))
                {
                    ha1 = Hash(hashType, ha1) + ":" + nonce + ":" + cnonce;
                }
            }
            string ha2 = method + ":" + uri;
            if (StringUtil.qh(qop, "auth-int"))
            {
                ha2 = ha2 + ":" + Hash(hashType, StringUtil.jf(body));
            }
            // With qop the string is nonce:nc:cnonce:qop:H(ha2), and without it nonce:H(ha2). The
            // result is H(H(ha1):string), e.g.
            // H(H(user:realm:pass):nonce:nc:cnonce:auth:H(GET:/path)).
            string response = nonce + ":";
            if (qop.Length > 0)
            {
                // nonceCount is not changed here; BuildAuthorization already raised it and formats
                // it through the same helpers.
                string count = StringUtil.jf(StringUtil.Y(8, StringUtil.g(nonceCount, 4)));
                response = response + count + ":" + cnonce + ":" + qop + ":";
            }
            response += Hash(hashType, ha2);
            response = Hash(hashType, Hash(hashType, ha1), response);
            string result = response;
            return result;
        }

        public string BuildAuthorization()
        {
            // Without a user name or a parsed nonce no header can be formed, so an empty string is
            // returned and the count is not touched.
            if (userName.Length == 0 || nonce.Length == 0)
            {
                return "";
            }
            TextBuffer header = new TextBuffer("Digest username=\"" + userName + "\"");
            header.jO(", realm=\"" + realm + "\"");
            if (qop.Length > 0)
            {
                header.jO(", qop=\"" + qop + "\"");
            }
            header.jO(", algorithm=\"" + algorithm + "\"");
            header.jO(", uri=\"" + uri + "\"");
            header.jO(", nonce=\"" + nonce + "\"");
            byte[] count = StringUtil.Y(8, StringUtil.g(++nonceCount, 4));
            header.jO(", nc=" + StringUtil.jf(count));
            string cnonce = clientNonce;
            if (cnonce.StartsWith("*"))
            {
                cnonce = StringUtil.qq(cnonce, 1);
            }
            header.jO(", cnonce=\"" + cnonce + "\"");
            header.jO(", response=\"" + ComputeResponse() + "\"");
            if (opaque.Length > 0)
            {
                header.jO(", opaque=\"" + opaque + "\"");
            }
            string result = header.M();
            return result;
        }

        /// <summary>
        /// Takes the value after the first occurrence of name= and returns an empty string if there
        /// is none. For a quoted value, quotes is 1 after the opening quote and drops to 0 at the
        /// closing one, and only a comma seen at 0 ends the value. In realm="a,b", nonce="x" the
        /// comma after a is passed over. The comma after b" ends the scan, and end then backs up
        /// onto the closing quote.
        /// </summary>
        private static string GetParameter(string challenge, string name)
        {
            int start = 0;
            int end = -1;
            int quotes = 0;
            start = challenge.IndexOf(name + "=");
            if (start == -1)
            {
                return "";
            }
            start += name.Length + 1;
            if (challenge[start] == '"')
            {
                start += ++quotes;
            }
            for (int m = start; m < challenge.Length && end == -1; m++)
            {
                switch (challenge[m])
                {
                    case ',':
                        if (quotes == 0)
                        {
                            end = m;
                        }
                        if (end > 0 && challenge[end - 1] == '"')
                        {
                            end--;
                        }
                        break;
                    case '"':
                        quotes--;
                        break;
                }
            }
            // When no comma ends the value, it runs to the end of the challenge, minus one
            // trailing quote if present.
            if (end == -1)
            {
                end = challenge.Length;
                if (end > start && challenge[end - 1] == '"')
                {
                    end--;
                }
            }
            string value = StringUtil.X(challenge, start, end);
            return value;
        }

        /// <summary>
        /// Converts the text with StringUtil.jh and runs it through StringUtil.Y with the given
        /// type and then with type 8. StringUtil.jf turns the result into the string used in
        /// headers and nonces.
        /// </summary>
        private static string Hash(int hashType, string text)
        {
            byte[] data = StringUtil.jh(text);
            data = StringUtil.Y(hashType, data);
            data = StringUtil.Y(8, data);
            string result = StringUtil.jf(data);
            return result;
        }

        /// <summary>
        /// The colon joins the two parts in the final response layout H(H(ha1):rest).
        /// </summary>
        private static string Hash(int hashType, string first, string second)
        {
            string result = Hash(hashType, first + ":" + second);
            return result;
        }
    }
}
