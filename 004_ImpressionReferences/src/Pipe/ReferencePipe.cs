using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Impression.References.Pipe
{
    /// <summary>
    /// Names shared by the assistant and the Reference Library: a project's identity, and the pipe
    /// that its library answers on.
    /// </summary>
    public static class ReferencePipe
    {
        /// <summary>
        /// The pipe a project's library listens on. Identities compare without regard to case, so
        /// the name is made from the identity in lower case; it is short enough for a socket path.
        /// </summary>
        public static string NameFor(string identity)
        {
            using (var sha = SHA256.Create())
            {
                var hash = sha.ComputeHash(Encoding.UTF8.GetBytes((identity ?? string.Empty).ToLowerInvariant()));
                return "Impression.ReferenceLibrary." + BitConverter.ToString(hash, 0, 12).Replace("-", string.Empty);
            }
        }

        /// <summary>An Access project is known by its file's full path; null when there is no file.</summary>
        public static string MdbIdentity(string filename) =>
            string.IsNullOrWhiteSpace(filename) ? null : "mdb:" + Path.GetFullPath(filename);

        /// <summary>An SQL project is known by its server, its content catalog and its database id.</summary>
        public static string SqlIdentity(string dataSource, string catalog, int dbId) =>
            string.IsNullOrWhiteSpace(dataSource) || string.IsNullOrWhiteSpace(catalog) ? null
                : "sql:" + dataSource.Trim() + "/" + catalog.Trim() + "/" + dbId;

        /// <summary>A vector as it travels on the pipe: its 32-bit floats, little-endian, in base64.</summary>
        public static string EncodeVector(float[] vector)
        {
            if (vector == null) return null;
            var bytes = new byte[vector.Length * 4];
            for (int i = 0; i < vector.Length; i++)
            {
                var value = BitConverter.GetBytes(vector[i]);
                if (!BitConverter.IsLittleEndian) Array.Reverse(value);
                Buffer.BlockCopy(value, 0, bytes, i * 4, 4);
            }
            return Convert.ToBase64String(bytes);
        }
    }
}
