namespace DorneVik.Shared
{
    /// <summary>
    /// Text helpers shared by the views, dialogs and converters.
    /// </summary>
    public class CommonUtils
    {
        /// <summary>
        /// A volume as the reports list it, e.g. "NODE2 / E".
        /// </summary>
        public string formattedString(string serverName, string path)
        {
            return serverName + " / " + path;
        }

        /// <summary>
        /// A volume as the property pages list it, e.g. "NODE2/E".
        /// </summary>
        public string formattedStringNoSpaces(string serverName, string path)
        {
            return serverName + "/" + path;
        }
    }
}
