/*
 * Tests for the Pipe framing helpers. One test sends every supported kind of value across a real
 * named pipe between a server task and the test thread. The other tests feed the readers
 * hand-built frames from an in-memory stream: malformed counts, streams that end too early, char
 * arrays, and dates written in binary or text form.
 */
using System;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using Utility.Extensions;
using Utility.Systems;
using Xunit;

namespace Utility.Tests
{
    public class PipeTests
    {
        [Fact]
        public async Task StringsAndArraysCrossARealNamedPipe()
        {
            // A unique pipe name keeps parallel test runs from connecting to each other.
            string name = "utiltest_" + Guid.NewGuid().ToString("N");
            var dates = new[] { new DateTime(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc), new DateTime(1999, 12, 31, 0, 0, 0, DateTimeKind.Local) };

            // The server runs on its own task so that it and the client on the test thread can
            // each wait for the other to connect.
            Task server = Task.Run(() =>
            {
                using (var pipe = Pipe.StartServerWaitConnection(name))
                using (var bw = new BinaryWriter(pipe, Encoding.Default, true))
                {
                    Pipe.WriteString(bw, "geometry.g01.hdf");
                    Pipe.WriteStringArray(bw, new[] { "a", "", "Perimeter 1" });
                    Pipe.WriteArray(bw, new float[] { 1.5f, -2.25f, float.MaxValue });
                    Pipe.WriteArray(bw, new[] { true, false, true });
                    Pipe.WriteArray(bw, dates);
                    Pipe.WriteSqueezedArray(bw, new int[,] { { 1, 2, 3 }, { 4, 5, 6 } });
                    // A null array is sent and read back as an empty array, not as null.
                    Pipe.WriteArray<double>(bw, null);
                    Pipe.WriteDate(bw, dates[0]);
                    bw.Flush();
                    pipe.ReadByte(); // the client's receipt, so the pipe stays open until all is read
                }
            });

            using (var pipe = Pipe.StartClientWaitConnection(name))
            using (var br = new BinaryReader(pipe, Encoding.Default, true))
            {
                Assert.Equal("geometry.g01.hdf", Pipe.ReadString(br));
                Assert.Equal(new[] { "a", "", "Perimeter 1" }, Pipe.ReadStringArray(br));
                Assert.Equal(new float[] { 1.5f, -2.25f, float.MaxValue }, Pipe.ReadArray<float>(br));
                Assert.Equal(new[] { true, false, true }, Pipe.ReadArray<bool>(br));
                var readDates = Pipe.ReadArray<DateTime>(br);
                // DateTime equality compares ticks only, so the Kind is checked separately.
                Assert.Equal(dates, readDates);
                Assert.Equal(dates[1].Kind, readDates[1].Kind);
                // The squeezed 2 × 3 array arrives as one flat array in row order.
                Assert.Equal(new[] { 1, 2, 3, 4, 5, 6 }, Pipe.ReadArray<int>(br));
                Assert.Empty(Pipe.ReadArray<double>(br));
                Assert.Equal(dates[0], Pipe.ReadDate(br));
                pipe.WriteByte(1);
            }
            // Awaiting the server makes any exception it threw fail this test.
            await server;
        }

        [Fact]
        public void BadFramesAreRejected()
        {
            // A negative count and a count larger than 2 GB of data are refused before any allocation.
            Assert.Throws<InvalidDataException>(() => Pipe.ReadArray<double>(Reader(w => w.Write(-1))));
            // 300,000,000 doubles at 8 bytes each is 2.4 GB, over the limit.
            Assert.Throws<InvalidDataException>(() => Pipe.ReadArray<double>(Reader(w => w.Write(300000000))));
            Assert.Throws<InvalidDataException>(() => Pipe.ReadStringArray(Reader(w => w.Write(-2))));
            // A stream that ends before the announced bytes arrive throws instead of returning a short array.
            Assert.Throws<EndOfStreamException>(() => Pipe.ReadArray<int>(Reader(w => { w.Write(4); w.Write(7); })));
        }

        [Fact]
        public void CharArraysRoundTrip()
        {
            // Chars are framed like the other primitive arrays.
            Assert.Equal("Perimeter 1".ToCharArray(), Pipe.ReadArray<char>(Reader(w => Pipe.WriteArray(w, "Perimeter 1".ToCharArray()))));
        }

        [Fact]
        public void TextDatesKeepMillisecondsAndKind()
        {
            var dt = new DateTime(2020, 1, 2, 3, 4, 5, 678, DateTimeKind.Utc);
            DateTime read = Reader(w => w.Write(dt)).ReadDate();
            Assert.Equal(dt, read);
            Assert.Equal(dt.Kind, read.Kind);
            // A text date goes through ToString, which drops milliseconds, so only 5 s (not 5.678
            // s) comes back.
            Assert.Equal(dt.AddMilliseconds(-678), Reader(w => w.WriteStringA(dt.ToString())).ReadDate());
        }

        /// <summary>
        /// The writer leaves the stream open; the stream is rewound so that reading starts at the
        /// first written byte.
        /// </summary>
        static BinaryReader Reader(Action<BinaryWriter> write)
        {
            var ms = new MemoryStream();
            using (var bw = new BinaryWriter(ms, Encoding.Default, true))
                write(bw);
            ms.Position = 0;
            return new BinaryReader(ms);
        }
    }
}
