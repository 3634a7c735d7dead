/*
 * Helpers for IP subnet math, turning a prefix length into mask bytes and an address into its
 * network address, and for collecting WPF logical-tree descendants of one type.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Net;
using System.Windows;

namespace DorneVik
{
	static class Utilities
	{
		/// <summary>
		/// The XOR triple swaps values, so result[i] gets bits[length-1-i]. Both arrays are copies,
		/// so the input is untouched.
		/// </summary>
		public static BitArray BitsReverse(BitArray bits)
		{
			int length = bits.Count;
			BitArray reversedBits = new BitArray(bits);
			BitArray newBits = new BitArray(bits);

			for (int i = 0, j = length - 1; i < length; i++, j--)
			{
				reversedBits[i] = (reversedBits[i] ^ newBits[j]);
				newBits[j] = reversedBits[i] ^ newBits[j];
				reversedBits[i] = reversedBits[i] ^ newBits[j];
			}
			return reversedBits;
		}

		public static byte[] ConvertCIDR2Subnetmask(int cidr, int size)
		{
			var subnet = new byte[size];
			var bits = new BitArray(size * 8, false);
			// Example cidr 20, size 4: bits 0-19 are set, and reversal moves them to 12-31. CopyTo
			// yields 00,F0,FF,FF. On little-endian this is flipped to 255.255.240.0.
			for (var i = 0; i < cidr; ++i)
				bits.Set(i, true);

			BitsReverse(bits).CopyTo(subnet, 0);

			if (BitConverter.IsLittleEndian)
				Array.Reverse(subnet);

			return subnet;
		}

		public static IPAddress GetSubnet(DataKeeper.NetworkConnection connection)
		{
			var networkaddy = connection.IPAddress.GetAddressBytes();
			var len = networkaddy.Length;
			var subnet = ConvertCIDR2Subnetmask(connection.Mask, len);

			var netOctets = new byte[len];
			for (var i = 0; i < len; ++i)
				netOctets[i] = (byte)(networkaddy[i] & subnet[i]);

			return new IPAddress(netOctets);
		}

		public static List<T> GetVisualChildCollection<T>(this DependencyObject parent) where T : DependencyObject
		{
			var logicalCollection = new List<T>();
			GetVisualChildCollection<T>(parent, logicalCollection);
			return logicalCollection;
		}

		public static void GetVisualChildCollection<T>(DependencyObject parent, List<T> logicalCollection)
		  where T : DependencyObject
		{
			// Depth-first walk: a match is added before its descendants, and non-DependencyObject
			// children such as strings are skipped.
			foreach (Object child in LogicalTreeHelper.GetChildren(parent))
			{
				if (child is DependencyObject)
				{
					var depChild = child as DependencyObject;
					if (child is T)
					{
						logicalCollection.Add(child as T);
					}
					GetVisualChildCollection<T>(depChild, logicalCollection);
				}
			}
		}
	}
}
