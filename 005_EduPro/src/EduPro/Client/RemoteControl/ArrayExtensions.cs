/*
 * Small array helpers that copy a slice out of an array, or write and read a ushort as two bytes
 * at a given offset.
 */
namespace EduPro.Client.RemoteControl
{
    using System;

    public static class ArrayExtensions
    {
        public static T[] SubArray<T>(this T[] data, int index, int length)
        {
            T[] result = new T[length];
            Array.Copy(data, index, result, 0, length);
            return result;
        }

        public static void Set(this byte[] array, ushort value, int pos)
        {
            // BitConverter uses the machine's byte order, so on the same platform Set and Get
            // agree with each other.
            Array.Copy(BitConverter.GetBytes(value), 0, array, pos, 2);
        }

        public static ushort Get(this byte[] array, int pos)
        {
            return BitConverter.ToUInt16(array, pos);
        }
    }
}
