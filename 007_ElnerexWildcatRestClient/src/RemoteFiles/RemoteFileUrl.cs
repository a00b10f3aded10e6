/*
 * Splits a URL string into scheme, authority, path, query and fragment with one regular-expression
 * match taken in the constructor. Every property reads that stored match again on each access, so
 * nothing is cached. Host, Login and Password cut the authority further at '@' and ':'. Segments
 * splits the path on '/', and Parameters splits the query on '&' and '='. IsValid rests only on
 * Host being non-empty. No part is percent-decoded.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class RemoteFileUrl
    {
        #region -- Constants --

        private const int URI_GROUPS_COUNT = 10;
        
        private const int URI_SCHEME_INDEX = 2;
        private const int URI_SOURCE_INDEX = 4;
        private const int URI_PATH_INDEX = 5;
        private const int URI_QUERY_INDEX = 7;
        private const int URI_FRAGMENT_INDEX = 9;
        /// <summary>
        /// Every part of the pattern is optional, so it matches any string from its start. Text
        /// without "//" gets an empty authority, and what follows any scheme lands in the path, so
        /// "mailto:x" has path "x".
        /// </summary>
        private static readonly Regex UrlRegex = new Regex(@"^(([^:/?#]+):)?(//([^/?#]*))?([^?#]*)(\?([^#]*))?(#(.*))?"); 

        #endregion

        #region -- Private members --

        private Match m_match;

        #endregion

        #region -- Public properties --

        public string Url { get; private set; }

        public string Scheme
        {
            get
            {
                string scheme = string.Empty;

                if (m_match.Success)
                    scheme = m_match.Groups[URI_SCHEME_INDEX].Value;

                return scheme;
            }
        }

        public string Authority
        {
            get
            {
                string authority = string.Empty;

                if (m_match.Success)
                    authority = m_match.Groups[URI_SOURCE_INDEX].Value;

                return authority;
            }
        }

        /// <summary>
        /// Skips past the first '@' and stops at the next ':'. With no '@', IndexOf gives -1, and
        /// adding 1 starts the search at 0. For "u:p@h:8080" the '@' is at 3, so the host is
        /// Substring(4, 1) = "h".
        /// </summary>
        public string Host
        {
            get
            {
                string host = string.Empty;

                if (!string.IsNullOrEmpty(Authority))
                {
                    int indexOfSeparator = Authority.IndexOf('@') + 1;
                    int indexOfPort = Authority.IndexOf(':', indexOfSeparator);

                    if (indexOfPort > 0)
                        host = Authority.Substring(indexOfSeparator, indexOfPort - indexOfSeparator);
                    else
                        host = Authority.Substring(indexOfSeparator);
                }

                return host;
            }
        }

        /// <summary>
        /// Takes the text before '@', cut at a ':' only when that colon comes before the '@'. So
        /// "u:p@h" gives "u", and "u@h:80" also gives "u" because its colon belongs to the port.
        /// With no '@' there is no login.
        /// </summary>
        public string Login
        {
            get
            {
                string login = string.Empty;

                if (m_match.Success)
                {
                    int indexOfSeparator = Authority.IndexOf('@');

                    if (indexOfSeparator >= 0)
                    {
                        int indexOfPasswordSeparator = Authority.IndexOf(':');

                        if (indexOfPasswordSeparator < 0 || indexOfPasswordSeparator > indexOfSeparator)
                            login = Authority.Substring(0, indexOfSeparator);
                        else
                            login = Authority.Substring(0, indexOfPasswordSeparator);
                    }                       
                }

                return login;
            }
        }

        /// <summary>
        /// Takes the text between the first ':' and the '@', so "u:p@h" gives "p". A colon at index
        /// 0 or after the '@' yields an empty password.
        /// </summary>
        public string Password
        {
            get
            {
                string password = string.Empty;

                if (m_match.Success)
                {
                    int indexOfSeparator = Authority.IndexOf('@');

                    if (indexOfSeparator >= 0)
                    {
                        int indexOfPasswordSeparator = Authority.IndexOf(':');

                        if (indexOfPasswordSeparator > 0 && indexOfPasswordSeparator < indexOfSeparator)
                            password = Authority.Substring(indexOfPasswordSeparator + 1, indexOfSeparator - indexOfPasswordSeparator - 1);
                    }
                }

                return password;
            }
        }
        
        public string Path
        {
            get
            {
                string path = string.Empty;

                if (m_match.Success)
                    path = m_match.Groups[URI_PATH_INDEX].Value;

                return path;
            }
        }

        /// <summary>
        /// Builds a new list on each read and drops empty entries, so "/a//b/" gives ["a", "b"].
        /// </summary>
        public List<string> Segments
        {
            get
            {
                List<string> segments = new List<string>();

                if (!string.IsNullOrEmpty(Path))
                {
                    string[] segmentArray = Path.Split(new char[] { '/' }, System.StringSplitOptions.RemoveEmptyEntries);

                    foreach (string segment in segmentArray)
                    {
                        segments.Add(segment);
                    }
                }                

                return segments;
            }
        }

        public string Query
		{
			get 
			{ 			    
				string query = string.Empty;

				if (m_match.Success)
					query = m_match.Groups[URI_QUERY_INDEX].Value;

				return query;
			}
		}

		public string Fragment
		{
			get 
			{ 
				string fragment = string.Empty;

				if (m_match.Success)
					fragment = m_match.Groups[URI_FRAGMENT_INDEX].Value;

				return fragment;
			}
		}

        /// <summary>
        /// Keeps only pairs whose '=' is past index 0, so "a" and "=v" are skipped. The key ends at
        /// the first '=', so "a=b=c" maps a to "b=c". A repeated key makes Dictionary.Add throw
        /// ArgumentException.
        /// </summary>
        public Dictionary<string, string> Parameters
        {
            get
            {
                Dictionary<string, string> parameters = new Dictionary<string, string>();

                if (!string.IsNullOrEmpty(Query))
                {
                    string[] paramters = Query.Split(new char[] { '&' }, System.StringSplitOptions.RemoveEmptyEntries);

                    foreach (string parameter in paramters)
                    {
                        int separatorIndex = parameter.IndexOf('=');

                        if (separatorIndex > 0)
                            parameters.Add(parameter.Substring(0, separatorIndex), parameter.Substring(separatorIndex + 1));
                    }
                }

                return parameters;
            }
        }

        #endregion

        #region -- Public properties --

		public bool IsValid
		{
			get
			{
                if (string.IsNullOrEmpty(Host))
					return false;

                return true;
			}
		}

        #endregion

        #region -- Constructors --

        /// <summary>
        /// Runs the match once. Regex.Match throws ArgumentNullException for a null url.
        /// </summary>
        public RemoteFileUrl(string url)
		{
            this.Url = url;
            m_match = UrlRegex.Match(url);
		}

        #endregion

    }
}
