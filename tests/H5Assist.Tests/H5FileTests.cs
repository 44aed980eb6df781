/*
 * Exercises the H5Assist library end to end against real HDF5 files kept in a temporary folder for
 * each test instance. Each test writes with H5Writer, then reads back with H5Reader or with the
 * writer itself, and compares values, shapes, names and types. Further tests cover the row, column
 * and one-dimensional caches reached through CacheCollection, including use from parallel threads,
 * and H5Diff's messages for two files that differ in one value. xUnit makes a new instance per
 * test, so each test gets its own folder, and Dispose removes it. One test runs the external
 * h5dump tool, so that tool must be on the path.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using H5Assist;
using H5Assist.Caching;
using H5Assist.Differences;
using H5Assist.Identifiers;
using Utility.Progress;
using Xunit;

namespace H5Assist.Tests
{
    public class H5FileTests : IDisposable
    {
        /// <summary>
        /// The "N" format gives 32 hex digits without dashes, so runs and parallel test classes get
        /// separate folder names; nothing here creates the folder itself.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "h5assist-tests-" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// Only builds the path; it does not create the file.
        /// </summary>
        private string NewFile(string name) => Path.Combine(_dir, name);

        /// <summary>
        /// The delete is recursive, so every file a test wrote goes with the folder; the Exists
        /// check covers a test that never created it.
        /// </summary>
        public void Dispose()
        {
            if (Directory.Exists(_dir))
                Directory.Delete(_dir, true);
        }

        [Fact]
        public void ArraysOfOneTwoAndThreeDimensionsRoundTripAndH5DumpReadsThem()
        {
            string file = NewFile("arrays.h5");
            var oneD = new float[] { 1.5f, -2f, 3.25f };
            var twoD = new int[,] { { 1, 2, 3 }, { 4, 5, 6 } };
            // Each value records its own index: threeD[1,2,3] = 100 + 20 + 3 = 123, so a
            // transposed or shifted read shows up as a wrong number.
            var threeD = new double[2, 3, 4];
            for (int i = 0; i < 2; i++)
                for (int j = 0; j < 3; j++)
                    for (int k = 0; k < 4; k++)
                        threeD[i, j, k] = i * 100 + j * 10 + k;
            // Strings of different lengths and an empty one must all survive the round trip
            // unchanged.
            var names = new[] { "alpha", "be", "" };

            // Closing the writer before the reader opens the same file lets the reader see
            // everything written.
            using (var writer = new H5Writer(file))
            {
                writer.WriteArray("/Results/OneD", oneD);
                writer.WriteArray("/Results/TwoD", twoD);
                writer.WriteArray("/Results/ThreeD", threeD);
                writer.WriteArray("/Results/Names", names);
            }

            using (var reader = new H5Reader(file))
            {
                float[] oneBack = null;
                int[,] twoBack = null;
                double[,,] threeBack = null;
                string[] namesBack = null;
                // The arrays start as null, so the reader must allocate each one from the stored
                // shape and element type.
                reader.ReadDataset("/Results/OneD", ref oneBack);
                reader.ReadDataset("/Results/TwoD", ref twoBack);
                reader.ReadDataset("/Results/ThreeD", ref threeBack);
                reader.ReadDataset("/Results/Names", ref namesBack);
                Assert.Equal(oneD, oneBack);
                Assert.Equal(twoD, twoBack);
                Assert.Equal(threeD, threeBack);
                Assert.Equal(names, namesBack);

                Assert.Equal(new long[] { 2, 3, 4 }, reader.GetDatasetDimensions("/Results/ThreeD"));
                Assert.Equal(typeof(int), reader.GetDatasetType("/Results/TwoD"));
                // The names come back sorted, not in the order they were written (OneD, TwoD,
                // ThreeD, Names).
                Assert.Equal(new[] { "Names", "OneD", "ThreeD", "TwoD" }, reader.GetDatasetNames("/Results"));

                int[] row = null;
                // Indices are zero-based: row 1 of {{1,2,3},{4,5,6}} is {4,5,6}, and column 2
                // below is {3,6}.
                reader.ReadRow("/Results/TwoD", 1, ref row);
                Assert.Equal(new[] { 4, 5, 6 }, row);
                int[] column = null;
                reader.ReadColumn("/Results/TwoD", 2, ref column);
                Assert.Equal(new[] { 3, 6 }, column);

                // Reading with the wrong element type or rank is refused.
                double[] wrongType = null;
                Assert.ThrowsAny<Exception>(() => reader.ReadDataset("/Results/OneD", ref wrongType));
                float[,] wrongRank = null;
                Assert.ThrowsAny<Exception>(() => reader.ReadDataset("/Results/OneD", ref wrongRank));
            }

            // The file is real HDF5: the HDF5 tools read it.
            var dump = Process.Start(new ProcessStartInfo("h5dump", "-d /Results/TwoD \"" + file + "\"")
            {
                RedirectStandardOutput = true,
                UseShellExecute = false
            });
            // All output is read before WaitForExit, so the child cannot stall on a full output
            // pipe while the test waits for it.
            string text = dump.StandardOutput.ReadToEnd();
            dump.WaitForExit();
            Assert.Equal(0, dump.ExitCode);
            // h5dump prefixes each printed row with its starting index, so "(1,0): 4, 5, 6" is the
            // second row of TwoD from column 0.
            Assert.Contains("(1,0): 4, 5, 6", text);
        }

        [Fact]
        public void AttributesAndGroups()
        {
            string file = NewFile("attributes.h5");
            using (var writer = new H5Writer(file))
            {
                // Creating the nested path also makes /Geometry, which the next line gives an
                // attribute and GetGroupNames later lists.
                writer.CreateGroup("/Geometry/Mesh");
                writer.WriteAttribute("/Geometry", "Title", "River reach");
                writer.WriteAttribute("/Geometry/Mesh", "Cells", 42);
                writer.WriteAttribute("/Geometry/Mesh", "Extent", new[] { 0.5, 10.0 });
                writer.WriteAttribute("/Geometry/Mesh", "Corners", new float[,] { { 1, 2 }, { 3, 4 } });
                // Writing Cells a second time replaces the value: the reader later sees 43 and
                // only one Cells name.
                writer.WriteAttribute("/Geometry/Mesh", "Cells", 43);
                writer.CreateGroup("/Geometry/Old");
                // The deleted group must no longer exist, so only Mesh is listed under /Geometry.
                writer.Delete("/Geometry/Old");

                // A write to a missing object fails for the caller, not only on the console.
                Assert.ThrowsAny<Exception>(() => writer.WriteAttribute("/Missing", "Title", "River reach"));
                Assert.ThrowsAny<Exception>(() => writer.WriteAttribute("/Missing", "Extent", new[] { 0.5, 10.0 }));
            }

            using (var reader = new H5Reader(file))
            {
                Assert.True(reader.ExistsAsGroup("/Geometry/Mesh"));
                Assert.False(reader.ExistsAsDataset("/Geometry/Mesh"));
                Assert.False(reader.ExistsAsGroup("/Geometry/Old"));
                // A path with a missing middle group gives false rather than an exception.
                Assert.False(reader.ExistsAsGroup("/Missing/Deeper"));
                Assert.Equal(new[] { "Mesh" }, reader.GetGroupNames("/Geometry"));

                string title = null;
                reader.ReadAttributeScalar("/Geometry", "Title", ref title);
                Assert.Equal("River reach", title);

                // The names are sorted before the comparison, so the order the reader returns them
                // in does not matter.
                Assert.Equal(new[] { "Cells", "Corners", "Extent" }, reader.GetAttributeNames("/Geometry/Mesh").OrderBy(n => n));
                // Values come back boxed by name; arrays keep their rank and element type, as the
                // casts to double[] and float[,] show.
                var all = reader.ReadAllAttributes("/Geometry/Mesh");
                Assert.Equal(43, all["Cells"]);
                Assert.Equal(new[] { 0.5, 10.0 }, (double[])all["Extent"]);
                Assert.Equal(new float[,] { { 1, 2 }, { 3, 4 } }, (float[,])all["Corners"]);

                // Title holds a string, so asking for it as a float yields NaN instead of
                // throwing.
                Assert.Equal(float.NaN, reader.TryReadSingleAttributeScalar("/Geometry", "Title"));
                // The attribute is absent, so the supplied default comes back.
                Assert.Equal("none", reader.TryReadStringAttributeScalar("/Geometry", "Nothing", "none"));
            }
        }

        [Fact]
        public void ExtendibleDatasetGrowsByRows()
        {
            string file = NewFile("extendible.h5");
            using (var writer = new H5Writer(file))
            {
                writer.Create2dExtendibleDataset<float>("/Series/Stage", 2, 3);
                writer.AddRows("/Series/Stage", new float[,] { { 1, 2, 3 }, { 4, 5, 6 } });
                writer.AddRow("/Series/Stage", new float[] { 7, 8, 9 });
                // Writing at a row past the end grows the dataset to reach it.
                writer.AddRows("/Series/Stage", new float[,] { { 13, 14, 15 } }, int.MinValue, 4);

                writer.Create1dExtendibleDataset<int>("/Series/Count", 4);
                writer.AddElements("/Series/Count", new[] { 1, 2, 3 });
                // 3 + 5 = 8 elements, twice the chunk size of 4, so the dataset grows across
                // chunks.
                writer.AddElements("/Series/Count", new[] { 4, 5, 6, 7, 8 });

                Assert.Equal(new long[] { 5, 3 }, writer.GetDatasetDimensions("/Series/Stage"));
                Assert.Equal(new long[] { 2, 3 }, writer.GetChunkSize("/Series/Stage"));

                // Start row 1 and count 4 give rows 1 to 4, including the zero row 3.
                var rows = writer.ReadRows<float>("/Series/Stage", 1, 4);
                Assert.Equal(new float[,] { { 4, 5, 6 }, { 7, 8, 9 }, { 0, 0, 0 }, { 13, 14, 15 } }, rows);

                int[] some = null;
                // Start 2 and count 4 give elements 2 to 5 of {1..8}, that is 3, 4, 5, 6.
                writer.ReadElements("/Series/Count", 2, 4, ref some);
                Assert.Equal(new[] { 3, 4, 5, 6 }, some);

                float[,] picked = null;
                // The two lists are run starts and run lengths: row 0 for 1 row, then row 3 for 2
                // rows, giving three rows in all.
                writer.ReadRows("/Series/Stage", new List<int> { 0, 3 }, new List<int> { 1, 2 }, ref picked);
                Assert.Equal(new float[,] { { 1, 2, 3 }, { 0, 0, 0 }, { 13, 14, 15 } }, picked);

                // Reading past the end is refused.
                Assert.Throws<ArgumentException>(() => writer.ReadRows<float>("/Series/Stage", 4, 2));
            }
        }

        [Fact]
        public void CompoundDatasetWritesAndReadsColumns()
        {
            string file = NewFile("compound.h5");
            using (var writer = new H5Writer(file))
            {
                var def = new CompoundTypeDefinition();
                // The Name field is 6 characters wide, so "Middle gauge" reads back as "Middle".
                def.AddStringField("Name", 6);
                def.AddField<int>("ID");
                def.AddField<short>("Code");
                def.AddField<double>("Value");

                writer.Create1DCompoundDataset("/Tables/Gauges", 2, def);
                using (var cw = new CompoundWriter(writer, "/Tables/Gauges", 3))
                {
                    // Columns go by their position in the definition (Name 0, ID 1, Code 2, Value
                    // 3); ColumnIndex looks that position up by name.
                    cw.WriteColumn(cw.DataType.ColumnIndex("Name"), new[] { "Upper", "Middle gauge", "Low" });
                    cw.WriteColumn(1, new[] { 10, 20, 30 });
                    // Integer values go into the 16-bit field converted.
                    cw.WriteColumn(2, new[] { 7, -8, 9 });
                    cw.WriteColumn(3, new[] { 0.25, 1.5, 2.75 });
                }
                // Appends a fourth record, with values in field order and a short for the Code
                // field.
                writer.AddCompoundElement("/Tables/Gauges", new object[] { "Extra", 40, (short)1, 4.0 });
            }

            using (var reader = new H5Reader(file))
            {
                // A compound dataset reports CompoundFieldDefinition as its type instead of an
                // element type.
                Assert.Equal(typeof(CompoundFieldDefinition), reader.GetDatasetType("/Tables/Gauges"));
                var table = reader.ReadCompoundDataset("/Tables/Gauges");
                Assert.Equal(new[] { "Upper", "Middle", "Low", "Extra" }, table.GetColumn<string>("Name"));
                Assert.Equal(new[] { 10, 20, 30, 40 }, table.GetColumn<int>("ID"));
                Assert.Equal(new short[] { 7, -8, 9, 1 }, table.GetColumn<short>("Code"));
                Assert.Equal(new[] { 0.25, 1.5, 2.75, 4.0 }, table.GetColumn<double>("Value"));
                // An unknown column name yields null rather than an exception.
                Assert.Null(table.GetColumn<int>("Missing"));
            }
        }

        [Fact]
        public void CompoundTableRebuiltFromReadColumnsPacksFieldsAfterADroppedOne()
        {
            string file = NewFile("rebuild.h5");
            using (var writer = new H5Writer(file))
            {
                var def = new CompoundTypeDefinition();
                // Name, Length and ID take 4 bytes each, so the first layout has offsets 0, 4 and
                // 8.
                def.AddStringField("Name", 4);
                def.AddField<float>("Length");
                def.AddField<int>("ID");
                writer.Create1DCompoundDataset("/Lines", 2, def);
                using (var cw = new CompoundWriter(writer, "/Lines", 2))
                {
                    cw.WriteColumn(0, new[] { "BC1", "BC2" });
                    cw.WriteColumn(1, new[] { 1f, 2f });
                    cw.WriteColumn(2, new[] { 5, 6 });
                }

                // The old Length column is dropped and a new one goes last, as when line lengths are saved again.
                var kept = writer.ReadCompoundElements("/Lines").Where(kvp => kvp.Key.Name != "Length").OrderBy(kvp => kvp.Key.Offset).ToList();
                var rebuilt = new CompoundTypeDefinition();
                foreach (var kvp in kept)
                    rebuilt.AddField(kvp.Key);
                rebuilt.AddField<float>("Length");
                // The old dataset is deleted first so the path can be created again with the new
                // layout.
                writer.Delete("/Lines");
                writer.Create1DCompoundDataset("/Lines", 2, rebuilt);
                using (var cw = new CompoundWriter(writer, "/Lines", 2))
                {
                    for (int i = 0; i < kept.Count; i++)
                        cw.WriteColumn(i, kept[i].Value);
                    cw.WriteColumn(kept.Count, new[] { 10.5f, 20.5f });
                }
            }

            using (var reader = new H5Reader(file))
            {
                var fields = reader.ReadCompoundElements("/Lines").Keys.ToList();
                Assert.Equal(new[] { "Name", "ID", "Length" }, fields.Select(f => f.Name));
                Assert.Equal(new[] { 0, 4, 8 }, fields.Select(f => f.Offset));
                var table = reader.ReadCompoundDataset("/Lines");
                Assert.Equal(new[] { "BC1", "BC2" }, table.GetColumn<string>("Name"));
                Assert.Equal(new[] { 5, 6 }, table.GetColumn<int>("ID"));
                Assert.Equal(new[] { 10.5f, 20.5f }, table.GetColumn<float>("Length"));
            }
        }

        [Fact]
        public void RowCacheReadsRowsAcrossChunks()
        {
            string file = NewFile("rows.h5");
            using (var writer = new H5Writer(file))
            {
                // Chunks of 4 rows by 3 columns, so 10 rows fill chunks 0–3 and 4–7 plus a partial
                // chunk 8–9.
                writer.Create2dExtendibleDataset<float>("/Results/WSE", 4, 3);
                var values = new float[10, 3];
                for (int r = 0; r < 10; r++)
                    for (int c = 0; c < 3; c++)
                        values[r, c] = r * 10 + c;
                writer.AddRows("/Results/WSE", values);
            }

            var caches = new CacheCollection();
            H5RowCache<float> cache = caches.GetRowCache<float>(file);
            // Asking again for the same file returns the same cache object.
            Assert.Same(cache, caches.GetRowCache<float>(file));

            // Row 7 lies in the second chunk and row 9 in the partial last chunk.
            Assert.Equal(new float[] { 70, 71, 72 }, cache.EnsureGetRow("/Results/WSE", 7));
            Assert.Equal(new float[] { 90, 91, 92 }, cache.EnsureGetRow("/Results/WSE", 9));
            // The index from GetIndex addresses both DatasetDimensions and the indexer.
            int index = cache.GetIndex("/Results/WSE");
            Assert.Equal(new long[] { 10, 3 }, cache.DatasetDimensions[index]);
            Assert.Equal(new float[] { 0, 1, 2 }, cache[index, 0]);
            // Row 10 is one past the last of the 10 rows.
            Assert.Throws<IndexOutOfRangeException>(() => cache.Item(index, 10));

            // Clear empties the cache's dataset list; PinDataset registers the dataset again so
            // rows can be read once more.
            caches.Clear();
            Assert.Empty(cache.Datasets);
            cache.PinDataset("/Results/WSE");
            Assert.Equal(new float[] { 30, 31, 32 }, cache.EnsureGetRow("/Results/WSE", 3));
        }

        [Fact]
        public void ParallelRequestsForOneFileGetTheSameCache()
        {
            string file = NewFile("shared.h5");
            using (var writer = new H5Writer(file))
                writer.WriteArray("/Values", new float[,] { { 1 } });

            // Twenty rounds, each with a fresh collection, give a race in creating the cache more
            // chances to show.
            for (int round = 0; round < 20; round++)
            {
                var caches = new CacheCollection();
                var got = new H5ColumnCache<float>[8];
                // Each request builds its own copy of the file name, as callers do.
                System.Threading.Tasks.Parallel.For(0, got.Length, i => got[i] = caches.GetColumnCache<float>(new string(file.ToCharArray())));
                // All eight parallel requests must have received one and the same cache object.
                Assert.All(got, c => Assert.Same(got[0], c));
            }
        }

        [Fact]
        public void OneDimensionalCacheServesParallelReadersWhileEvicting()
        {
            string file = NewFile("series.h5");
            using (var writer = new H5Writer(file))
            {
                // Chunks of 10 elements over 400 values give 40 chunks.
                writer.Create1dExtendibleDataset<int>("/Series", 10);
                writer.AddElements("/Series", Enumerable.Range(0, 400).ToArray());
            }

            // Room for one chunk only, so most reads evict while others are reading.
            var cache = new H5Cache1D<int>(file) { CacheSizePerDataset = 0 };
            cache.EnsureDataset("/Series");
            int index = cache.GetIndex("/Series");
            // 37 and 400 share no factor, so i * 37 % 400 visits every index 0..399 five times in
            // 2000 reads, jumping between chunks (i = 11 gives 407 % 400 = 7); each value equals
            // its index because the data came from Range.
            var reads = System.Threading.Tasks.Task.Run(() => System.Threading.Tasks.Parallel.For(0, 2000,
                new System.Threading.Tasks.ParallelOptions { MaxDegreeOfParallelism = 8 },
                i => Assert.Equal(i * 37 % 400, cache.Item(index, i * 37 % 400))));
            // The outer task and the 60-second wait turn a hang into a failed assertion instead of
            // a stuck test run.
            Assert.True(reads.Wait(TimeSpan.FromSeconds(60)), "The reads did not finish.");
        }

        [Fact]
        public void StringTableRowsAndNumericElementRunsAreRead()
        {
            string file = NewFile("reads.h5");
            using (var writer = new H5Writer(file))
            {
                writer.WriteArray("/Names", new[,] { { "a", "bb" }, { "ccc", "d" } });
                writer.WriteArray("/Flow", new[] { 1.0, 2.0, 3.0, 4.0, 5.0 });
            }

            using (var reader = new H5Reader(file))
            {
                string[] row = null;
                // Row 1 of the 2 by 2 string array is {"ccc", "d"}.
                reader.ReadRow("/Names", 1, ref row);
                Assert.Equal(new[] { "ccc", "d" }, row);

                double[] picked = null;
                // Runs of start 0 length 1 and start 3 length 2 pick elements 0, 3 and 4, that is
                // 1.0, 4.0 and 5.0.
                reader.MultiReadElements("/Flow", new List<int> { 0, 3 }, new List<int> { 1, 2 }, ref picked);
                Assert.Equal(new[] { 1.0, 4.0, 5.0 }, picked);
            }
        }

        [Fact]
        public void AppendedStringLongerThanTheStoredWidthIsCut()
        {
            string file = NewFile("labels.h5");
            using (var writer = new H5Writer(file))
            {
                writer.Create2dExtendibleStringDataset("/Labels", 2, 2, 4);
                writer.AddStringRows("/Labels", new[,] { { "Up", "Downstream" } });
            }

            using (var reader = new H5Reader(file))
            {
                string[,] labels = null;
                reader.ReadDataset("/Labels", ref labels);
                // The stored width is 4 characters: "Up" is kept and "Downstream" becomes "Down".
                Assert.Equal(new[,] { { "Up", "Down" } }, labels);
            }
        }

        [Fact]
        public void DiffReportsTheOneValueThatDiffers()
        {
            string fileA = NewFile("base.h5");
            string fileB = NewFile("new.h5");
            // The two files are the same except element 2 of /Plan/Flow, 3.0 against 3.5.
            foreach (var (file, changed) in new[] { (fileA, 3.0), (fileB, 3.5) })
            {
                using (var writer = new H5Writer(file))
                {
                    writer.WriteArray("/Plan/Flow", new[] { 1.0, 2.0, changed, 4.0 });
                    writer.WriteArray("/Plan/Cells", new[] { 1, 2, 3 });
                    writer.WriteAttribute("/Plan", "Name", "Run");
                }
            }

            var messages = new List<string>();
            // Progress values are ignored; only the messages are kept for the checks.
            var prog = new ActionProgressReporter(p => { }, (msg, type) => messages.Add(msg));
            H5Diff.Diff(fileA, fileB, prog);

            // Difference lines carry the "</>" marker; Cells and the Name attribute match, so
            // exactly one such line is expected.
            var differences = messages.Where(m => m.Contains("</>")).ToList();
            Assert.Single(differences);
            // 3.0 prints as "3", and the index in brackets is the element's position.
            Assert.Contains("Dataset[2] 3 [Base] vs 3.5 [New]", differences[0]);
            Assert.Contains(messages, m => m.Contains("DATASET: /Plan/Flow"));
        }
    }
}
