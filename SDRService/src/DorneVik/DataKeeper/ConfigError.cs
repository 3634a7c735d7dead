/*
 * Splits a raw error message into its text and the first web link found in it, exposing both as
 * read-only properties. The constructor runs the extraction once, so neither value changes
 * afterwards.
 */
using System;
using System.Text.RegularExpressions;

namespace DorneVik.DataKeeper
{
    public class ConfigError
    {
        private string text;
        private string url;
        
        public ConfigError(string originalError)
        {
            // A null message leaves both Text and Url null.
            if (originalError != null)
            {
                this.text = ExtractUrl(originalError);
            }
        }

        public string Text
        {
            get
            {
                return this.text;
            }
        }

        public string Url
        {
            get
            {
                return this.url;
            }
        }

        private string ExtractUrl(string originalError)
        {
            string error = "";
            if (originalError != null)
            {
                Regex regex = new Regex(@"(http(s)?://([\w+?\.\w+])+([a-zA-Z0-9\~\!\@\#\$\%\^\&\*\(\)_\-\=\+\\\/\?\.\:\;\'\,]*)?)", RegexOptions.IgnoreCase);
                error = originalError;
                MatchCollection mc = regex.Matches(originalError);
                if (mc.Count > 0)
                {
                    this.url = mc[0].Value;
                    error = error.Replace(mc[0].Value, "");
                }
            }
            return error;
        }
    }
}
