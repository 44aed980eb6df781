/*
 * Wraps HDF5 object and group identifiers so they close through IDisposable. H5ObjectID opens an
 * object of any kind by path. H5GroupID creates or opens a group through static factories that
 * share one constructor, which throws on a negative id. A group can list its link names, filtered
 * by the type of object each link points to. Each Dispose closes the id and sets it to -1.
 */
using System;
using System.Collections.Generic;
using System.Text;
using HDF.PInvoke;

namespace H5Assist.Identifiers
{
    /// <summary>
    /// An open group or dataset (by path), closed on Dispose.
    /// </summary>
    public class H5ObjectID : IDisposable
    {
        public long ObjectId { get; private set; }

        public H5ObjectID(long fileId, string objectName)
        {
            ObjectId = H5O.open(fileId, objectName);
            // HDF5 signals failure with a negative id, so a failed open throws instead of
            // producing an unusable wrapper.
            if (ObjectId < 0)
                throw new Exception("Could not open " + objectName);
        }

        public void Dispose()
        {
            if (ObjectId >= 0)
                H5O.close(ObjectId);
            ObjectId = -1;
        }
    }

    /// <summary>
    /// An open group, closed on Dispose.
    /// </summary>
    public class H5GroupID : IDisposable
    {
        public long GroupId { get; private set; }

        private H5GroupID(long groupId, string groupName)
        {
            // Both Create and Open pass through here, so a failed HDF5 call becomes an exception
            // rather than a stored negative id.
            if (groupId < 0)
                throw new Exception("Could not open group " + groupName);
            GroupId = groupId;
        }

        public static H5GroupID Create(long fileId, string groupName)
        {
            return new H5GroupID(H5G.create(fileId, groupName), groupName);
        }

        public static H5GroupID Open(long fileId, string groupName)
        {
            return new H5GroupID(H5G.open(fileId, groupName), groupName);
        }

        /// <summary>
        /// Names (in name order) of the links in this group whose target is of the given object type.
        /// </summary>
        public List<string> GetLinkNames(H5O.type_t objectType)
        {
            var names = new List<string>();
            var info = new H5G.info_t();
            // If the group info cannot be read, an empty list is returned rather than an exception
            // thrown.
            if (H5G.get_info(GroupId, ref info) < 0)
                return names;
            for (ulong i = 0; i < info.nlinks; i++)
            {
                // With a null buffer the call returns only the name length. Because links are
                // indexed by name in increasing order, the loop visits them in name order.
                int length = (int)H5L.get_name_by_idx(GroupId, ".", H5.index_t.NAME, H5.iter_order_t.INC, i, null, IntPtr.Zero);
                if (length < 0)
                    continue;
                // The extra byte holds the terminator that HDF5 writes, and decoding only length
                // bytes drops it.
                byte[] buffer = new byte[length + 1];
                H5L.get_name_by_idx(GroupId, ".", H5.index_t.NAME, H5.iter_order_t.INC, i, buffer, (IntPtr)buffer.Length);
                string name = Encoding.UTF8.GetString(buffer, 0, length);
                var objInfo = new H5O.info_t();
                // The name is resolved relative to this group. A link whose target info cannot be
                // read is skipped.
                if (H5O.get_info_by_name(GroupId, name, ref objInfo) >= 0 && objInfo.type == objectType)
                    names.Add(name);
            }
            return names;
        }

        public void Dispose()
        {
            if (GroupId >= 0)
                H5G.close(GroupId);
            GroupId = -1;
        }
    }
}
