using System;
using System.Collections;
using System.Linq;
using log4net;
using System.Text.RegularExpressions;
using System.Net;

namespace DorneVik.Util
{
    /// <summary>
    /// Utility functions for dealing with IP address information.
    /// </summary>
    public class IPUtils
    {
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(IPUtils));

        /// <summary>
        /// Matches anything outside digits, hex letters, '.', ':' and '/'. launderAddress deletes
        /// those characters rather than rejecting the address.
        /// </summary>
        private static readonly Regex OFFENDING_IP_CHARS_PATTERN = new Regex("[^/\\.0-9a-fA-F:]");
        /// <summary>
        /// These are prefix matches on the text. "^224\." matches only 224.x.x.x, not the whole
        /// multicast range.
        /// </summary>
        private static readonly Regex[] BAD_REPLICATION_IPV4_PATTERNS = new Regex[] { new Regex("^127\\."), new Regex("^169\\.254"), new Regex("^224\\.") };
        /// <summary>
        /// The link-local prefix is matched in either case, as hex digits may be written in either.
        /// </summary>
        private static readonly Regex[] BAD_REPLICATION_IPV6_PATTERNS = new Regex[] { new Regex("^fe80", RegexOptions.IgnoreCase), new Regex("^::1") };
        /// <summary>
        /// Returns true if the address can be used for replication purpose. 
        /// </summary>
        /// <param name="address">An IP address string to check</param>
        /// <returns>false if the address should not be used for replication otherwise true</returns>
        public static Boolean IsAddressValidForReplication(String address)
        {
            Boolean result = true;
            // A null address throws here, before the try block. Only the part before the first '/'
            // is tested, and a mask after a second '/' is ignored.
            String[] addressParts = address.Split(new char[] { '/' });

            foreach (Regex pattern in BAD_REPLICATION_IPV4_PATTERNS)
            {
                if (pattern.Match(addressParts[0]).Success)
                {
                    return false;
                }
            }

            foreach (Regex pattern in BAD_REPLICATION_IPV6_PATTERNS)
            {
                if (pattern.Match(addressParts[0]).Success)
                {
                    return false;
                }
            }

            IPAddress IP;
            int mask = 0;
            try {
                IP = IPAddress.Parse(addressParts[0]);
                if (addressParts.Length > 1)
                {
                    mask = int.Parse(addressParts[1]);
                }
            } catch (Exception)
            {
                log.Debug("Parse of address " + address + " failed, so return false");
                return false;
            }
            if ((IP == null))
            {
                return false;
            }
            // The unspecified and loopback addresses are rejected only when written with /128.
            // Bare "::1" was already caught by the prefix patterns, but bare "::" passes.
            if ((IP.Equals(IPAddress.Parse("::")) && (mask == 128)) || (IP.Equals(IPAddress.Parse("::1")) && (mask == 128)))
            {
                result = false;
            }
            // This catches IPv6 multicast addresses of the ff00::/8 form.
            if (addressParts[0].StartsWith("ff", StringComparison.CurrentCultureIgnoreCase))
            {
                result = false;
            }

            return result;
        }

        /// <summary>
        /// Sanitises the supplied IP.  If invalid characters are detected then these
        /// are removed.  If the address is of the form ddd.ddd.ddd.ddd/ddd.ddd.ddd.ddd
        /// then the netmask portion is converted into a number of bits of netmask.
        /// </summary>
        /// <param name="address">address an IP address such as 169.254.111.92 or 23a.54b.111c.92d </param>
        /// <returns>The sanitised address</returns>
        public static String launderAddress(String address)
        {
            String result = OFFENDING_IP_CHARS_PATTERN.Replace(address, "");

            String[] parts = result.Split(new char[] { '/' });
            if (parts.Length > 1)
            {
                // A "/64" suffix is returned unchanged as a prefix length and never read as a
                // dotted mask.
                if (parts[1].Equals("64"))
                {
                    return parts[0] + "/" + parts[1];
                }
                int val = 0;
                if (!int.TryParse(parts[1], out val)) {
                    result = parts[0] + "/" + ConvertLiteralMask(parts[1]);
                }
            }
            return result;
        }

        /// <summary>
        /// Converts from the literal mask to the number of mask bits set.
        /// If the supplied mask is not 4 octets, then 0 is returned.
        /// </summary>
        /// <param name="mask">The netmask in the form ddd.ddd.ddd.ddd</param>
        /// <returns>the number of bits set in that mask</returns>
        public static int ConvertLiteralMask(String mask)
        {
            int result = 0;
            String[] parts = mask.Split(new char[] { '.' });

            // Any count other than 4 parts yields 0. A part that is not a byte in the range 0 to
            // 255 makes Byte.Parse throw.
            if (parts.Length == 4)
            {
               byte[] bytes = new byte[4];

               for (int i = 0; i < 4; i++)
               {
                  // The octets are stored in reverse order, but since only set bits are counted
                  // the order does not change the result.
                  bytes[i] = Byte.Parse(parts[3 - i]);
               }

               BitArray bits = new  BitArray(bytes);

               for (int i = 0; i < bits.Length; i++)
               {
                  result += bits[i] ? 1 : 0;
               }
            }

            return result;
        }
    }
}
