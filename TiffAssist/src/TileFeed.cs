/*
 * Runs a caller's action on every level-0 tile of a TIFF in parallel: tiles are read one at a time
 * on the calling thread and each is handed to its own task, with reading paused while eight tasks
 * are active. The filename overloads open and dispose a reader around the call, and the overloads
 * taking a single-argument action drop the tile index. A nested helper can instead fill a
 * concurrent bag with tiles read in batches.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace TiffAssist
{
    public class TileFeed<T> where T: struct
    {
        /// <summary>
        /// Fills Tiles with (index, tile) pairs from level 0 in order, five per batch, sleeping
        /// while the bag holds fullBag or more; Done turns true once the next index equals
        /// numTiles, e.g. numTiles 12 stops after tile 11 even in the middle of a batch.
        /// </summary>
        private class TileGetter
        {
            public ConcurrentBag<Tuple<int,T[,]>> Tiles;
            private int _currentTile;
            private int _maxTile;
            private TiffReader<T> _reader;
            private int _fullBagSize;
            public bool Done = false;

            public TileGetter(
                TiffReader<T> reader,
                int numTiles,
                int fullBag = 15)
            {
                _reader = reader;
                Tiles = new ConcurrentBag<Tuple<int, T[,]>>();
                _currentTile = 0;
                _maxTile = numTiles;
                _fullBagSize = fullBag;
            }

            public void StartGorge()
            {
                while (true)
                {
                    if (CheckDone())
                        return;

                    while (Tiles.Count >= _fullBagSize)
                    {
                        Thread.Sleep(SLEEPYTIME);
                    }

                    for (int ii = 0; ii < 5; ii++)
                    {
                        T[,] tile = null;
                        _reader.GetTile(0, _currentTile, ref tile);
                        Tiles.Add(new Tuple<int, T[,]>(_currentTile, tile));
                        _currentTile++;

                        if (CheckDone())
                            return;
                    }
                }
            }

            private bool CheckDone()
            {
                if (_maxTile == _currentTile)
                {
                    Done = true;
                    return true;
                }
                return false;
            }
        }

        private const int SLEEPYTIME = 10;
        private const int MaxTasks = 8;

        public static void ForEach(
            TiffReader<T> reader,
            Action<int, T[,]> tileAction)
        {
            // Only level 0 is visited; reading stays on this thread, and only the actions run in
            // tasks.
            var numTiles = reader.GetNumTiles(0);
            int tasksActive = 0;
            var tasks = new List<Task>();

            for (int ii = 0; ii < numTiles; ii++)
            {
                T[,] currentTile = null;
                reader.GetTile(0, ii, ref currentTile);
                // Copied into a loop-local so each task's closure gets its own index instead of
                // the shared loop variable ii.
                int tileIndex = ii;

                // Throttles to MaxTasks running actions; tasksActive is changed with Interlocked
                // because finishing tasks decrement it from other threads.
                while (tasksActive >= MaxTasks)
                {
                    Thread.Sleep(SLEEPYTIME);
                }

                tasks.Add(Task.Factory.StartNew(() =>
                {
                    try
                    {
                        tileAction.Invoke(tileIndex, currentTile);
                    }
                    finally
                    {
                        // Decremented in finally so a throwing action still frees its slot for the
                        // throttle above.
                        Interlocked.Decrement(ref tasksActive);
                    }
                }));

                Interlocked.Increment(ref tasksActive);
            }

            // Returns only after every action has finished; if any action threw, WaitAll throws an
            // AggregateException holding the errors.
            Task.WaitAll(tasks.ToArray());
        }


        public static void ForEach(
            TiffReader<T> reader,
            Action<T[,]> tileAction)
        {
            ForEach(reader, (idx, arr) => tileAction.Invoke(arr));
        }

        public static void ForEach(
            string filename,
            Action<int, T[,]> tileAction)
        {
            // The reader is disposed as soon as ForEach returns, once all actions on their
            // tiles have finished.
            using (var reader = new TiffReader<T>(filename))
            {
                ForEach(reader, tileAction);
            }
        }

        public static void ForEach(
            string filename,
            Action<T[,]> tileAction)
        {
            using (var reader = new TiffReader<T>(filename))
            {
                ForEach(reader, (idx, arr) => tileAction.Invoke(arr));
            }
        }
    }
}
