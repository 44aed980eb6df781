/*
 * Builds hyperslab selections on an HDF5 file dataspace and pairs each one with a new simple
 * memory dataspace shaped like the selected block, so a caller can read or write that block. The
 * append and insert helpers read the dataset's current extent through its SpaceId, grow the
 * dataset with set_extent only where the block reaches past that extent, and replace the dataset's
 * SpaceId. They then select the block on that refreshed space. The complex builders join several
 * blocks into one selection: the first block replaces any earlier selection and the rest are OR-ed
 * in. Each instance owns its memory dataspace and closes it on Dispose.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HDF.PInvoke;

namespace H5Assist.Identifiers
{
    /// <summary>
    /// A selection in a dataset's file dataspace together with the matching memory dataspace (SpaceId, of
    /// shape Dimensions). The append and insert helpers first extend the dataset where the block reaches past
    /// its extent, and refresh the dataset's SpaceId.
    /// </summary>
    public class H5HyperslabID : IDisposable
    {
        /// <summary>
        /// Memory dataspace owned by this instance. Dispose sets it to -1 so that a second Dispose
        /// does not close it again.
        /// </summary>
        public long SpaceId { get; private set; }
        public ulong[] Dimensions { get; }

        private H5HyperslabID(ulong[] dims)
        {
            Dimensions = dims;
            // A null maximum-dims argument fixes the memory space at dims, so it always matches
            // the block size.
            SpaceId = H5S.create_simple(dims.Length, dims, null);
        }

        /// <summary>
        /// Selects the block of size dims at offset in the file dataspace.
        /// </summary>
        public static H5HyperslabID Open(long fileSpaceId, ulong[] dims, ulong[] offset)
        {
            // Stride and block are null, so each dimension selects dims[k] contiguous elements
            // from offset[k]. SET discards any earlier selection on the file space. A negative
            // status throws.
            if (H5S.select_hyperslab(fileSpaceId, H5S.seloper_t.SET, offset, null, dims, null) < 0)
                throw new ArgumentException("Invalid hyperslab selection.");
            return new H5HyperslabID(dims);
        }

        public static H5HyperslabID AppendRows(H5DatasetID dataset, ulong[] dims)
        {
            // Expects a 2D dataset. For example, an extent of 10x4 with dims 3x4 extends to 13x4
            // and selects from row 10, column 0. Dims of 3x6 would also widen the dataset to 6
            // columns.
            ulong[] cur = Extent(dataset);
            Extend(dataset, new[] { cur[0] + dims[0], Math.Max(cur[1], dims[1]) });
            return Open(dataset.SpaceId, dims, new ulong[] { cur[0], 0 });
        }

        public static H5HyperslabID AppendColumns(H5DatasetID dataset, ulong[] dims)
        {
            ulong[] cur = Extent(dataset);
            // Mirrors AppendRows: an extent of 10x4 with dims 10x2 becomes 10x6, with the block at
            // (0, 4).
            Extend(dataset, new[] { Math.Max(cur[0], dims[0]), cur[1] + dims[1] });
            return Open(dataset.SpaceId, dims, new ulong[] { 0, cur[1] });
        }

        public static H5HyperslabID AppendElements(H5DatasetID dataset, ulong[] block)
        {
            ulong[] cur = Extent(dataset);
            Extend(dataset, new[] { cur[0] + block[0] });
            return Open(dataset.SpaceId, block, new ulong[] { cur[0] });
        }

        public static H5HyperslabID InsertRows(H5DatasetID dataset, ulong[] dims, int startRow)
        {
            ulong[] cur = Extent(dataset);
            ulong start = (ulong)startRow;
            // Overwrites existing rows and grows only if the block runs past the end. For example,
            // an extent of 10x4 with startRow 8 and dims 5x4 becomes 13x4, and rows 8 to 12 are
            // selected.
            Extend(dataset, new[] { Math.Max(cur[0], start + dims[0]), Math.Max(cur[1], dims[1]) });
            return Open(dataset.SpaceId, dims, new ulong[] { start, 0 });
        }

        public static H5HyperslabID Insert1D(H5DatasetID dataset, ulong[] dims, int startIdx)
        {
            ulong[] cur = Extent(dataset);
            ulong start = (ulong)startIdx;
            Extend(dataset, new[] { Math.Max(cur[0], start + dims[0]) });
            return Open(dataset.SpaceId, dims, new ulong[] { start });
        }

        public static H5HyperslabID Insert2D(H5DatasetID dataset, ulong[] dims, int startRow, int startCol)
        {
            ulong[] cur = Extent(dataset);
            ulong row = (ulong)startRow, col = (ulong)startCol;
            // Each axis grows independently. For example, an extent of 5x5 with the block at (4,
            // 2) and dims 3x2 becomes 7x5.
            Extend(dataset, new[] { Math.Max(cur[0], row + dims[0]), Math.Max(cur[1], col + dims[1]) });
            return Open(dataset.SpaceId, dims, new ulong[] { row, col });
        }

        /// <summary>
        /// Selects full-width row blocks; the memory shape is the total row count by the width.
        /// </summary>
        public static H5HyperslabID CreateComplexRows(IList<int> startRows, IList<int> numRows, ulong[] size, long fileSpaceId)
        {
            // Expects numRows to match startRows entry for entry, because the memory shape sums
            // every numRows entry. For example, starts {0, 10} with counts {2, 3} give a 5-row
            // memory space.
            for (int i = 0; i < startRows.Count; i++)
                Select(fileSpaceId, i, new[] { (ulong)startRows[i], 0UL }, new[] { (ulong)numRows[i], size[1] });
            return new H5HyperslabID(new[] { (ulong)numRows.Sum(), size[1] });
        }

        /// <summary>
        /// Selects full-height column blocks; the memory shape is the height by the total column count.
        /// </summary>
        public static H5HyperslabID CreateComplexColumns(IList<int> startColumns, IList<int> numColumns, ulong[] size, long fileSpaceId)
        {
            for (int i = 0; i < startColumns.Count; i++)
                Select(fileSpaceId, i, new[] { 0UL, (ulong)startColumns[i] }, new[] { size[0], (ulong)numColumns[i] });
            return new H5HyperslabID(new[] { size[0], (ulong)numColumns.Sum() });
        }

        /// <summary>
        /// Selects runs of elements of a 1D dataset; the memory shape is the total element count.
        /// </summary>
        public static H5HyperslabID CreateComplexElements(IList<int> numElements, IList<int> startElements, ulong[] size, long fileSpaceId)
        {
            for (int i = 0; i < startElements.Count; i++)
                Select(fileSpaceId, i, new[] { (ulong)startElements[i] }, new[] { (ulong)numElements[i] });
            return new H5HyperslabID(new[] { (ulong)numElements.Sum() });
        }

        private static void Select(long fileSpaceId, int i, ulong[] start, ulong[] count)
        {
            // The first block uses SET to clear any earlier selection. Later blocks use OR, so the
            // file selection is the union of all blocks.
            var op = i == 0 ? H5S.seloper_t.SET : H5S.seloper_t.OR;
            if (H5S.select_hyperslab(fileSpaceId, op, start, null, count, null) < 0)
                throw new ArgumentException("Invalid hyperslab selection.");
        }

        private static ulong[] Extent(H5DatasetID dataset)
        {
            // The array length is the dataset's rank, so the result has one entry per dimension.
            ulong[] dims = new ulong[H5S.get_simple_extent_ndims(dataset.SpaceId)];
            H5S.get_simple_extent_dims(dataset.SpaceId, dims, null);
            return dims;
        }

        private static void Extend(H5DatasetID dataset, ulong[] newDims)
        {
            // Skips set_extent when the size is unchanged, which leaves the existing SpaceId open.
            if (Extent(dataset).SequenceEqual(newDims))
                return;
            if (H5D.set_extent(dataset.DatasetId, newDims) < 0)
                throw new Exception("Could not extend dataset " + dataset.DatasetName);
            // The old dataspace still describes the old extent. It is replaced so that the Open
            // call that follows selects against the new extent through dataset.SpaceId.
            H5S.close(dataset.SpaceId);
            dataset.SpaceId = H5D.get_space(dataset.DatasetId);
        }

        public void Dispose()
        {
            if (SpaceId >= 0)
                H5S.close(SpaceId);
            SpaceId = -1;
        }
    }
}
