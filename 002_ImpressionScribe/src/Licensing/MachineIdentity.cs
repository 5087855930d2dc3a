/*
 * Derives a machine ID as the upper-case hex SHA-256 of a versioned string built from the Windows
 * MachineGuid, the machine name and the current user's domain name. Nothing is stored; each call
 * recomputes the value, so it stays the same only as long as those inputs do.
 */
using System;
using Microsoft.Win32;
using System.Security.Cryptography;
using System.Text;

namespace ImpressionScribe.Licensing
{
    public static class MachineIdentity
    {
        private static string ReadMachineGuid()
        {
            try
            {
                // The 64-bit view makes a 32-bit process on a 64-bit system read the same registry
                // key as a 64-bit process, not a redirected copy.
                RegistryView view = Environment.Is64BitOperatingSystem ? RegistryView.Registry64 : RegistryView.Default;

                using (RegistryKey baseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view))
                using (RegistryKey key = baseKey.OpenSubKey(@"SOFTWARE\Microsoft\Cryptography", false))
                {
                    // A missing key or value, or any registry error, yields an empty string.
                    return (key?.GetValue("MachineGuid") as string ?? string.Empty).Trim();
                }
            }
            catch
            {
                return string.Empty;
            }
        }

        private static string ComputeStableHash(string raw)
        {
            using (SHA256 sha256 = SHA256.Create())
            {
                byte[] bytes = Encoding.UTF8.GetBytes(raw);
                byte[] hash = sha256.ComputeHash(bytes);

                var sb = new StringBuilder(hash.Length * 2);
                // Upper-case hex gives 64 characters.
                foreach (byte b in hash)
                    sb.Append(b.ToString("X2"));

                return sb.ToString();
            }
        }

        public static string GetOrCreateMachineId()
        {
            string machineGuid = ReadMachineGuid(); // stable OS-level identifier
            string machineName = (Environment.MachineName ?? string.Empty).Trim().ToUpperInvariant();

            string domain = (Environment.UserDomainName ?? string.Empty).Trim().ToUpperInvariant();

            // Build a stable “input string” for hashing
            string input = string.Join("|", new[]
            {
                "impression-scribe-machine-v1",
                machineGuid,
                machineName,
                domain
            });

            // When all three inputs are blank, a fixed string is hashed, so every such machine
            // gets the same ID.
            if (string.IsNullOrWhiteSpace(machineGuid) &&
                string.IsNullOrWhiteSpace(machineName) &&
                string.IsNullOrWhiteSpace(domain))
            {
                input = "impression-scribe-machine-v1|fallback";
            }

            return ComputeStableHash(input);
        }
    }
}
