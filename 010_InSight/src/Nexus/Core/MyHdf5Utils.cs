/*
 * Helpers over the HDF5CSharp wrapper: they flush and close a group, write string attributes only
 * when they are non-empty, and read the first value of a named attribute from a loaded element.
 */
using System.Linq;
using HDF.PInvoke;
using HDF5CSharp;
using HDF5CSharp.DataTypes;

namespace Nexus.Core
{
    public static class MyHdf5Utils
    {
        public static void FlushDataAndCloseObject(long objectId)
        {
            // The flush runs first so that buffered data reaches the file before the handle is
            // closed.
            Hdf5.Flush(objectId, H5F.scope_t.LOCAL);
            Hdf5.CloseGroup(objectId);
        }

        public static void WriteAttribute(long groupId, string name, string v)
        {
            if (!string.IsNullOrEmpty(v))
            {
                Hdf5.WriteAttribute(groupId, name, Normalize(v));
            }
        }

        public static string Normalize(string v)
        {
            return !string.IsNullOrEmpty(v) ? v : "";
        }

        public static T GetAtributeValue<T>(this Hdf5Element tree, string atributeName)
        {
            var distance = tree.Attributes.FirstOrDefault(x => x.Name == atributeName);

            if (distance is null)
            {
                return default;
            }

            // A missing attribute gives default(T). A present one must hold a T array with at
            // least one entry, or the cast or First throws.
            return ((T[])(object)distance.Values).First();
        }
    }

}
