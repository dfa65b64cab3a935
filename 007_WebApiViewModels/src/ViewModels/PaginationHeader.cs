/*
 * Builds the JSON value of a pagination response header from the current request and the paging
 * numbers. HeaderValue reads Records, TotalPages, Page and PageSize and asks PreviousLink and
 * NextLink for relative URIs. Both of those go through BuildUriForPage, which copies the request's
 * query parameters listed in KnownParameters, replaces page, and appends them to the request path.
 * With no Request set, the header value and both links are empty strings.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;

namespace WebApiViewModels.ViewModels
{
    public class PaginationHeader
    {
        public int Records { get; set; }

        public int TotalPages { get; set; }

        public int Page { get; set; }

        const string PageParamName = "page";
        /// <summary>
        /// The field default of 10 is always overwritten by the constructor, whose pageSize default
        /// is 1000.
        /// </summary>
        int _pageSize = 10;
        public int PageSize
        {
            get { return _pageSize; }
            // Values below 1 become 1000 rather than raising an error: PageSize = 0 or -5 yields
            // 1000, while 25 stays 25.
            set { _pageSize = value < 1 ? 1000 : value; }
        }

        public HttpRequestMessage Request { get; set; }
        /// <summary>
        /// A public field, not a property; nothing in this class reads it, so it only tells the
        /// caller which header name to use.
        /// </summary>
        public string HeaderName = "X-Pagination";

        /// <summary>
        /// Compared with each query key after that key is lowercased, so an entry such as "Name"
        /// never matches. Keys that are not listed are left out of the generated links.
        /// </summary>
        public string[] KnownParameters { get; set; }

        public PaginationHeader(HttpRequestMessage request = null, string[] knownParameters = null, int page = 0, int pageSize = 1000, int records = 0, int totalPages = 0)
        {
            Request = request;
            KnownParameters = knownParameters;
            Records = records;
            TotalPages = totalPages;
            Page = page;
            PageSize = pageSize;
        }

        public string PreviousLink()
        {
            // On page 1 this asks for page 0, which BuildUriForPage turns into an empty string.
            return BuildUriForPage(Page - 1);
        }

        public string NextLink()
        {
            // A next page is offered only while items remain beyond this one. With Page 2,
            // PageSize 10 and Records 25, 20 < 25 gives a link to page 3. On Page 3, 30 < 25 is
            // false, so -1 is passed and the link comes back empty.
            return BuildUriForPage(Page * this.PageSize < Records ? Page + 1 : -1);
        }

        /// Returns the pagination header value as JSON
        public string HeaderValue()
        {
            if (Request == null)
            {
                return string.Empty;
            }

            var prevLink = PreviousLink();
            var nextLink = NextLink();

            // An anonymous type, so the JSON property names are exactly these member names, with
            // Records emitted as TotalCount.
            var headerInfo = new
            {
                TotalCount = Records,
                TotalPages = TotalPages,
                Page = Page,
                PageSize = PageSize,
                PreviousLink = prevLink,
                NextLink = nextLink
            };

            return JsonConvert.SerializeObject(headerInfo);
        }

        /// Builds the paged URI for the given page.
        private string BuildUriForPage(int page)
        {
            if (Request == null)
            {
                return string.Empty;
            }

            // Keeps only the parameters listed in KnownParameters and drops any existing page
            // entry, so the new page number replaces it rather than repeating it.
            var queryStringNameValues = Request.GetQueryNameValuePairs().ToList();
            var queryStringAsNameValues = new List<KeyValuePair<string, string>>();
            foreach (var keyValuePair in queryStringNameValues)
            {
                if (this.KnownParameters.Contains(keyValuePair.Key.ToLower()) & keyValuePair.Key != PageParamName)
                    queryStringAsNameValues.Add(keyValuePair);
            }

            // A page below 1 means there is no such link; this is how PreviousLink on page 1 and
            // NextLink past the last page both yield an empty string.
            if (page < 1)
            {
                return string.Empty;
            }

            var newPageKeyValuePair = new KeyValuePair<string, string>(PageParamName, page.ToString());
            queryStringAsNameValues.Add(newPageKeyValuePair);


            // LocalPath holds only the path, so the scheme, host and original query are left out
            // and the link is relative.
            var path = Request.RequestUri.LocalPath;
            // The check is on the built list, so the page parameter is added even when the
            // request has no query string.
            if (queryStringAsNameValues.Count > 0)
            {
                var queryString = "?";
                foreach (var keyValuePair in queryStringAsNameValues)
                {
                    // The first pair follows "?" directly and later ones are joined with "&". A
                    // known name=x plus page 3 on /api/emp gives /api/emp?name=x&page=3.
                    if (queryString == "?")
                    {
                        queryString += keyValuePair.Key + "=" + keyValuePair.Value;
                    }
                    else
                    {
                        queryString += "&" + keyValuePair.Key + "=" + keyValuePair.Value;
                    }
                }
                path += queryString;
            }

            return path;
        }

    }
}
