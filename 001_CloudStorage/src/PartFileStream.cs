/*
 * Splits everything written to it across a series of files, each holding at most partSize bytes,
 * and treats a partSize of zero or less as a single unsplit file. The constructor opens the first
 * part, and every write path counts bytes in partWritten. When that count reaches partSize, the
 * write calls OpenPart, which closes the current InnerStream and opens the next file behind a
 * BufferedSink. Part names come from filling the first run of '?' in the name with a zero-padded
 * counter.
 */
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace CloudStorage
{
    internal sealed class PartFileStream : ByteStream
    {
        /// <summary>
        /// The currently open part; it is replaced each time OpenPart runs.
        /// </summary>
        internal ByteStream InnerStream = null;
        private bool overwrite = false;
        private String fileName = "";
        private long partSize = 0;
        /// <summary>
        /// Bytes written to the current part, reset to zero whenever a new part opens.
        /// </summary>
        private long partWritten = 0;
        /// <summary>
        /// Number given to the next numbered part; it only advances when the name contains a '?'
        /// placeholder.
        /// </summary>
        private int partIndex = 0;

        public PartFileStream(String name, long size, bool overwriteExisting)
        {
            partSize = size;
            fileName = name;
            overwrite = overwriteExisting;
            this.OpenPart(name);
        }

        /// <summary>
        /// Always receives the template name, not the previous part's name, so the placeholder is
        /// still there to be filled for each new part.
        /// </summary>
        private void OpenPart(String name)
        {
            bool exists = false;
            try
            {
                if (this.InnerStream != null)
                {
                    this.InnerStream.Close();
                }
            }
            catch (System.IO.IOException)
            {
                throw new ApiException(304, "Error closing file \"" + name + "\".");
            }

            partWritten = 0;

            // A '?' at position 0 does not count as a placeholder because IndexOf must return more
            // than 0, and the placeholder is ignored when splitting is off.
            if (partSize > 0 && name.IndexOf("?", StringComparison.Ordinal) > 0)
            {
                int start = name.IndexOf("?", StringComparison.Ordinal);
                int width = 0;

                for (int i = start; i < name.Length; i++)
                {
                    if (name[i] == '?')
                    {
                        width++;
                    }
                    else
                    {
                        break;
                    }
                }
                string number = partIndex.ToString() ?? "";
                // Left-pads with zeros up to the placeholder width, so "log???.txt" with partIndex
                // 2 becomes "log002.txt"; a number longer than the width is kept whole.
                for (; width > number.Length; number = "0" + number) continue;

                name = StringUtil2.Substring(name, 0, start) + number + StringUtil2.SubstringFrom(name, start + width);
                partIndex++;
            }

            exists = new FileChecker(name).Y();
            // With no placeholder, every part reuses the same name, so when overwrite is false the
            // result of this check on that name decides whether code 8 is raised.
            if (!overwrite & exists)
            {
                throw new ApiException(8, "File \"" + name + "\" exists and Overwrite is set to false.");
            }

            try
            {
                InnerStream = new BufferedSink(new CertFileStream(name));
            }
            catch (System.IO.IOException)
            {
                throw new ApiException(3, "Cannot create file \"" + name + "\".");
            }
        }

        override public void Write(String text)
        {
            this.Write(StringUtil2.DefaultEncoding().GetBytes(text));
        }

        override public void Write(long value)
        {
            this.Write((int)value);
        }

        override public void Write(char value)
        {
            this.Write((int)value);
        }

        override public void Write(byte[] data)
        {
            this.Write(data, 0, data.Length);
        }

        override public void Write(byte[] data, int offset, int count)
        {
            if (data == null)
            {
                throw new System.NullReferenceException();
            }

            // The final sum check catches offset + count wrapping past int.MaxValue into a
            // negative value.
            if (offset < 0 || offset > data.Length || count < 0 || offset + count > data.Length || offset + count < 0)
            {
                throw new System.Exception();
            }

            if (count == 0)
            {
                return;
            }

            int chunk;
            while (count > 0)
            {
                chunk = count;
                if (partSize > 0)
                {
                    // Caps each chunk at the room left in the current part; with partSize 100,
                    // partWritten 70 and count 50, the loop writes 30, opens a new part, then
                    // writes 20.
                    chunk = (int)Math.Min(count, partSize - partWritten);
                }

                InnerStream.Write(data, offset, chunk);
                offset += chunk;
                count -= chunk;
                partWritten += chunk;

                // The next part is opened as soon as the limit is reached, not on the following
                // write.
                if (partSize > 0 && partWritten >= partSize)
                {
                    this.OpenPart(fileName);
                }
            }
        }

        async public override Task WriteAsync(byte[] data, int offset, int count, CancellationToken token)
        {
            if (data == null)
            {
                throw new System.NullReferenceException();
            }

            if (offset < 0 || offset > data.Length || count < 0 || offset + count > data.Length || offset + count < 0)
            {
                throw new System.Exception();
            }

            if (count == 0)
            {
                return;
            }

            int chunk;
            while (count > 0)
            {
                chunk = count;
                if (partSize > 0)
                {
                    chunk = (int)Math.Min(count, partSize - partWritten);
                }

                await InnerStream.WriteAsync(data, offset, chunk, token);
                offset += chunk;
                count -= chunk;
                partWritten += chunk;

                if (partSize > 0 && partWritten >= partSize)
                {
                    this.OpenPart(fileName);
                }
            }
        }

        public override void Flush()
        {
            InnerStream.Flush();
        }

        async public override Task FlushAsync(CancellationToken token)
        {
            await InnerStream.FlushAsync(token);
        }

        override public void Close()
        {
            InnerStream.Close();
        }

        override public void Write(int value)
        {
            // Unlike the array overloads, this single-byte path rolls over before writing, so a
            // part that just filled is replaced only when the next byte arrives.
            if ((partSize > 0 && partWritten >= partSize))
            {
                this.OpenPart(fileName);
            }

            try
            {
                InnerStream.Write(value);
            }
            catch (System.IO.IOException)
            {
                throw new ApiException(3, "Cannot create file \"" + fileName + "\".");
            }
            partWritten++;
        }

        /// <summary>
        /// Counts only parts named through the placeholder, so it stays 0 when the name has no '?'.
        /// </summary>
        public int GetPartCount()
        {
            return partIndex;
        }
    }
}
