/*
 * Turns an int into a Guid. Its four BitConverter bytes fill the front of a zeroed 16-byte array,
 * so on little-endian machines 1 becomes 00000001-0000-0000-0000-000000000000.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.Json;

namespace NorroRo.Common.MemoryShared
{
    public class MemoryHelper
    {
        public static Guid ToGuid(int value)
        {
            byte[] bytes = new byte[16];
            BitConverter.GetBytes(value).CopyTo(bytes, 0);
            return new Guid(bytes);
        }
    }
}
