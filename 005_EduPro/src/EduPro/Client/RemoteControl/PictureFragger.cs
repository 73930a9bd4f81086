/*
 * Prepares screen pictures for sending. It computes a downscale factor that fits the screen into
 * the requested thumbnail size, scales the picture header by that factor, and cuts JPEG bytes into
 * numbered fragments. Each fragment starts with a 6-byte fragmentation header. Only the first
 * fragment also carries an 8-byte message header and the 12-byte picture header before its share
 * of image bytes.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace EduPro.Client.RemoteControl
{
    public class PictureFragger
    {
        /// <summary>
        /// Each field is multiplied by the scale and truncated toward zero, so with scale 0.5 a
        /// width of 1921 becomes 960; a new header is returned.
        /// </summary>
        public static PictureHeader ScaleHeader(double scale, PictureHeader fragmentHeader)
        {
            return new PictureHeader
            {
                Width = (int) (fragmentHeader.Width * scale),
                Height = (int) (fragmentHeader.Height * scale),
                XPosition = (int) (fragmentHeader.XPosition * scale),
                YPosition = (int) (fragmentHeader.YPosition * scale),
                ScreenWidth = (int) (fragmentHeader.ScreenWidth * scale),
                ScreenHeight = (int) (fragmentHeader.ScreenHeight * scale),
            };
        }

        /// <summary>
        /// Takes the smaller of the height and width ratios, each capped at 1 so a picture is never
        /// enlarged. For a 1920x1080 screen and a 500x312 thumbnail, 312/1080 = 0.289 and 500/1920
        /// = 0.260, so 0.260 is returned.
        /// </summary>
        public static double CalculateScale(PictureData pictureData, ScreenshotSize screenshotSize)
        {
            var scaleForHeight = (double) screenshotSize.Height / pictureData.ScreenHeight;
            var scaleForWidth = (double) screenshotSize.Width / pictureData.ScreenWidth;

            var scalePicture = Math.Min(1.0d, scaleForHeight);
            var scaleScreenshot = Math.Min(1.0d, scaleForWidth);

            return Math.Min(scalePicture, scaleScreenshot);
        }

        /// <summary>
        /// Runs lazily as an iterator, so no fragment is built until the caller enumerates, and
        /// each fragment is a new array from its own MemoryStream.
        /// </summary>
        public static IEnumerable<byte[]> GetFragmentationBytes(byte[] jpegBytes, int chunkSize, PictureHeader header,
            int fragmentId)
        {
            var numberOfChunks = GetNumberOfChunks(jpegBytes, chunkSize);

            for (var index = 0; index < numberOfChunks; ++index)
            {
                using (var thumbnailStream = new MemoryStream())
                {
                    WriteFragmentationHeader(numberOfChunks, index, thumbnailStream, fragmentId);

                    if (index == 0)
                    {
                        WritePictureDataHeader(header, thumbnailStream);
                    }

                    var offset = index * chunkSize;
                    var bytesToSend = GetBytesToSend(jpegBytes, chunkSize, offset);
                    thumbnailStream.Write(jpegBytes, offset, bytesToSend);

                    yield return thumbnailStream.ToArray();
                }
            }
        }

        /// <summary>
        /// Performs ceiling division. 2500 bytes in 1000-byte chunks gives 2 + 1 = 3. 2000 bytes
        /// gives 2, drops to 1 for the exact fit, and returns 2. Empty input gives 0 fragments, and
        /// a chunkSize of 0 throws DivideByZeroException for non-empty input.
        /// </summary>
        private static int GetNumberOfChunks(byte[] jpegBytes, int chunkSize)
        {
            if (jpegBytes.Length == 0)
            {
                return 0;
            }

            var numberOfChunks = jpegBytes.Length / chunkSize;
            if (jpegBytes.Length % chunkSize == 0)
            {
                numberOfChunks--;
            }

            return numberOfChunks + 1;
        }

        /// <summary>
        /// Returns chunkSize except for the last chunk, which gets only what remains: 2500 bytes at
        /// offset 2000 with a chunk size of 1000 gives 500.
        /// </summary>
        private static int GetBytesToSend(byte[] jpegBytes, int chunkSize, int offset)
        {
            var data = chunkSize;
            var remainingBytes = jpegBytes.Length - offset;
            if (remainingBytes < data)
            {
                data = remainingBytes;
            }

            return data;
        }

        private static void WritePictureDataHeader(PictureHeader header, MemoryStream thumbnailStream)
        {
            var pictureHeader = new MessageHeader
            {
                Length = 0x01,
                Type = MessageType.PictureData
            };

            var headerBytes = new byte[8];
            headerBytes.Set((ushort) pictureHeader.Length, 0x00);
            headerBytes.Set((ushort) pictureHeader.Type, 0x04);

            thumbnailStream.Write(headerBytes, 0, 8);
            thumbnailStream.Write(header.HeaderBytes, 0, PictureHeader.SizeOfHeader);
        }

        private static void WriteFragmentationHeader(int numberOfChunks, int index, MemoryStream thumbnailStream,
            int fragmentId)
        {
            // Three 16-bit fields at offsets 0, 2 and 4 hold the fragment id, the chunk count and
            // the chunk index, each cast to ushort.
            var fragBytes = new byte[2 * 3];
            var chunks = numberOfChunks;
            var fragment = index;

            fragBytes.Set((ushort) fragmentId, 0x00);
            fragBytes.Set((ushort) chunks, 0x02);
            fragBytes.Set((ushort) fragment, 0x04);

            thumbnailStream.Write(fragBytes, 0, fragBytes.Length);
        }
    }
}
