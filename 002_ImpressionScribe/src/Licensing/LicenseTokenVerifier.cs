/*
 * Decides without the network whether a cached signed license token lets the app run, using only
 * an embedded RSA public key and the clock. TryValidateOffline runs its checks in a fixed order
 * and returns the first failing check's message: presence, signature, version, key match, machine
 * binding, issue time, token lifetime, then the optional subscription expiry. The signature step
 * re-serializes the payload to compact JSON and verifies it against a public key built by walking
 * the PEM's DER bytes by hand into RSAParameters. Nothing is written here; LicenseManager decides
 * what to store from the result.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;

namespace ImpressionScribe.Licensing
{
    internal static class LicenseTokenVerifier
    {
        /// <summary>
        /// Only verifies signatures; replacing it makes every token signed for the current key fail
        /// verification.
        /// </summary>
        private const string PublicKeyPem =
@"-----BEGIN PUBLIC KEY-----
MIIBIjANBgkqhkiG9w0BAQEFAAOCAQ8AMIIBCgKCAQEA+Jban6eXFqjq/+N/sv6Z
HncMXwh1yYcsphXVc1LzsHzbzmaJ895cP+Mtm0sAkpktW/J7VU47cd0ANyEO+y1f
Lzcrfkjed9SMnGZMAkjc7eLYWTnsG+8O2flMaceUiQRTLYYEZZG0KUoRAycwvRNS
unreYiP685WjM6SXiDWV7R8s5sng75VlTQL3t2mootjd5ygf28TeyG7foVfL5pOf
cIPAb0ERnLHwgwppUaghJza5ljbyQmjMSoIds7NjKe6cLqEnJtwsLKSeDPl0ZcwY
nbVNFPa6KSM2GkGSwv/w93SwQvI8/eNQRqnBL97u8RHhudvV/7TYHqUYfQvulz0i
uwIDAQAB
-----END PUBLIC KEY-----";

        /// <summary>
        /// The signature is checked before any payload field is read, so all later checks act on
        /// data covered by the signature.
        /// </summary>
        public static bool TryValidateOffline(LicenseCache cache, string machineId, out string message)
        {
            if (cache == null || string.IsNullOrWhiteSpace(cache.LicenseKey))
            {
                message = "Unable to verify license and no cached license exists.";
                return false;
            }

            if (cache.LicenseToken == null ||
                cache.LicenseToken.Payload == null ||
                string.IsNullOrWhiteSpace(cache.LicenseToken.Signature))
            {
                message = "Unable to verify license and no offline token exists.";
                return false;
            }

            if (!VerifySignature(cache.LicenseToken))
            {
                message = "Offline license token signature is invalid.";
                return false;
            }

            LicenseTokenPayload payload = cache.LicenseToken.Payload;

            // Only version 1 is accepted.
            if (payload.Version != 1)
            {
                message = "Offline license token version is not supported.";
                return false;
            }

            // The comparison ignores case; the cached key is stored upper-case.
            if (!string.Equals(payload.LicenseKey, cache.LicenseKey, StringComparison.OrdinalIgnoreCase))
            {
                message = "Offline token does not match the cached license.";
                return false;
            }

            // The payload carries a hash of the machine ID, not the ID itself, so the same hash is
            // recomputed here and compared ignoring case.
            string expectedMachineHash = ComputeMachineHash(machineId);
            if (!string.Equals(payload.MachineHash, expectedMachineHash, StringComparison.OrdinalIgnoreCase))
            {
                message = "Offline token does not belong to this machine.";
                return false;
            }

            DateTime validUntilUtc;
            if (!TryParseUtc(payload.ValidUntilUtc, out validUntilUtc))
            {
                message = "Offline token is missing a valid expiration.";
                return false;
            }

            DateTime now = DateTime.UtcNow;
            DateTime issuedAtUtc;
            // Allows five minutes of clock difference: a token issued three minutes in the future
            // passes, and one issued ten minutes ahead fails.
            if (!TryParseUtc(payload.IssuedAtUtc, out issuedAtUtc) || issuedAtUtc > now.AddMinutes(5))
            {
                message = "Offline license token has an invalid issue date.";
                return false;
            }

            // ValidUntilUtc is required and bounds how long the token works offline, whatever the
            // subscription end is.
            if (now > validUntilUtc)
            {
                message = "Offline license token has expired.";
                return false;
            }

            DateTime expiresOnUtc;
            // A missing or unparseable subscription expiry skips this check instead of failing it.
            if (TryParseUtc(payload.ExpiresOnUtc, out expiresOnUtc) && now > expiresOnUtc)
            {
                message = "License subscription has expired.";
                return false;
            }

            message = "Offline token verified.";
            return true;
        }

        /// <summary>
        /// Produces 64 lowercase hex characters from a fixed prefix plus the trimmed ID, with null
        /// treated as empty. Changing the prefix or the trimming changes every hash and breaks all
        /// tokens already issued.
        /// </summary>
        private static string ComputeMachineHash(string machineId)
        {
            using (SHA256 sha256 = SHA256.Create())
            {
                byte[] bytes = Encoding.UTF8.GetBytes("license-machine-v1|" + (machineId ?? string.Empty).Trim());
                byte[] hash = sha256.ComputeHash(bytes);
                var sb = new StringBuilder(hash.Length * 2);
                foreach (byte b in hash)
                {
                    sb.Append(b.ToString("x2"));
                }

                return sb.ToString();
            }
        }

        /// <summary>
        /// Any exception, such as bad Base64, a key that cannot be parsed or a rejected signature
        /// format, gives false instead of throwing.
        /// </summary>
        private static bool VerifySignature(LicenseToken token)
        {
            try
            {
                byte[] signature = Convert.FromBase64String(token.Signature);
                // The verified bytes are the re-serialized payload, not the text the server sent.
                // Any change to how LicenseTokenPayload serializes (property names, order, null
                // handling or whitespace) changes these bytes and makes existing signatures fail.
                string payloadJson = JsonConvert.SerializeObject(token.Payload, Formatting.None, new JsonSerializerSettings
                {
                    NullValueHandling = NullValueHandling.Include
                });
                byte[] payloadBytes = Encoding.UTF8.GetBytes(payloadJson);

                using (RSACryptoServiceProvider rsa = CreateRsaFromPublicKey(PublicKeyPem))
                {
                    // RSACryptoServiceProvider.VerifyData uses PKCS#1 v1.5 padding; the OID
                    // selects SHA-256 as the hash.
                    return rsa.VerifyData(payloadBytes, CryptoConfig.MapNameToOID("SHA256"), signature);
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// AssumeUniversal treats text with no offset as UTC, and AdjustToUniversal returns a
        /// UTC-kind value, so the ToUniversalTime call below leaves it unchanged. Blank or
        /// unparseable text returns false with the default DateTime.
        /// </summary>
        private static bool TryParseUtc(string value, out DateTime utcDateTime)
        {
            utcDateTime = default(DateTime);
            if (string.IsNullOrWhiteSpace(value))
            {
                return false;
            }

            DateTime parsed;
            if (!DateTime.TryParse(
                value,
                null,
                System.Globalization.DateTimeStyles.AdjustToUniversal | System.Globalization.DateTimeStyles.AssumeUniversal,
                out parsed))
            {
                return false;
            }

            utcDateTime = parsed.ToUniversalTime();

            return true;
        }

        /// <summary>
        /// A new provider is built for each verification; the caller disposes it through its using
        /// block.
        /// </summary>
        private static RSACryptoServiceProvider CreateRsaFromPublicKey(string publicKeyPem)
        {
            RSAParameters rsaParameters = DecodeX509PublicKey(DecodePem(publicKeyPem, "PUBLIC KEY"));
            var rsa = new RSACryptoServiceProvider();
            rsa.ImportParameters(rsaParameters);
            return rsa;
        }

        /// <summary>
        /// Removes the named BEGIN and END markers and all CR and LF characters, then decodes the
        /// remaining Base64 to DER bytes.
        /// </summary>
        private static byte[] DecodePem(string pem, string section)
        {
            string begin = "-----BEGIN " + section + "-----";
            string end = "-----END " + section + "-----";
            string content = pem
                .Replace(begin, string.Empty)
                .Replace(end, string.Empty)
                .Replace("\r", string.Empty)
                .Replace("\n", string.Empty)
                .Trim();

            return Convert.FromBase64String(content);
        }

        /// <summary>
        /// Walks the DER structure in order: outer header, a fixed 15-byte algorithm identifier, a
        /// second header followed by a required zero byte, an inner header, then the modulus and
        /// exponent integers. Each header accepts only the one- or two-byte long length forms and
        /// skips those length bytes; any other form throws CryptographicException.
        /// </summary>
        private static RSAParameters DecodeX509PublicKey(byte[] x509Key)
        {
            using (var mem = new MemoryStream(x509Key))
            using (var binaryReader = new BinaryReader(mem))
            {
                // ReadUInt16 is little-endian, so each constant holds its two stream bytes in
                // reverse: 0x8130 matches 0x30 followed by 0x81 in the data.
                ushort twoBytes = binaryReader.ReadUInt16();
                if (twoBytes == 0x8130)
                {
                    binaryReader.ReadByte();
                }
                else if (twoBytes == 0x8230)
                {
                    binaryReader.ReadInt16();
                }
                else
                {
                    throw new CryptographicException("Invalid X509 key.");
                }

                // Fewer than 15 bytes left also fails the comparison, because ReadBytes returns a
                // shorter array.
                byte[] seqOid = binaryReader.ReadBytes(15);
                byte[] expectedSeqOid = new byte[]
                {
                    0x30, 0x0D, 0x06, 0x09, 0x2A, 0x86, 0x48, 0x86, 0xF7,
                    0x0D, 0x01, 0x01, 0x01, 0x05, 0x00
                };

                if (!CompareArrays(seqOid, expectedSeqOid))
                {
                    throw new CryptographicException("Invalid algorithm identifier.");
                }

                twoBytes = binaryReader.ReadUInt16();
                if (twoBytes == 0x8103)
                {
                    binaryReader.ReadByte();
                }
                else if (twoBytes == 0x8203)
                {
                    binaryReader.ReadInt16();
                }
                else
                {
                    throw new CryptographicException("Invalid key data.");
                }

                // The byte right after the second header must be zero.
                if (binaryReader.ReadByte() != 0x00)
                {
                    throw new CryptographicException("Invalid key data.");
                }

                twoBytes = binaryReader.ReadUInt16();
                if (twoBytes == 0x8130)
                {
                    binaryReader.ReadByte();
                }
                else if (twoBytes == 0x8230)
                {
                    binaryReader.ReadInt16();
                }
                else
                {
                    throw new CryptographicException("Invalid key data.");
                }

                // The modulus is read before the exponent, matching their order in the key.
                // Leading zero bytes are dropped because RSAParameters takes unsigned big-endian
                // values.
                int modulusSize = GetIntegerSize(binaryReader);
                byte[] modulus = binaryReader.ReadBytes(modulusSize);

                int exponentSize = GetIntegerSize(binaryReader);
                byte[] exponent = binaryReader.ReadBytes(exponentSize);

                var rsaParams = new RSAParameters
                {
                    Modulus = modulus,
                    Exponent = exponent
                };

                return rsaParams;
            }
        }

        /// <summary>
        /// Reads an integer tag and length and returns the byte count without leading zeros,
        /// leaving the stream at the first value byte. For example, 0x02 0x82 0x01 0x01 0x00 gives
        /// a length of 0x0101 = 257, and the one leading zero lowers it to 256.
        /// </summary>
        private static int GetIntegerSize(BinaryReader reader)
        {
            if (reader.ReadByte() != 0x02)
            {
                throw new CryptographicException("Expected integer.");
            }

            byte lenByte = reader.ReadByte();
            int count;

            if (lenByte == 0x81)
            {
                count = reader.ReadByte();
            }
            else if (lenByte == 0x82)
            {
                byte highByte = reader.ReadByte();
                byte lowByte = reader.ReadByte();
                // The two length bytes arrive high byte first and are placed low byte first for
                // BitConverter.
                count = BitConverter.ToInt32(new byte[] { lowByte, highByte, 0x00, 0x00 }, 0);
            }
            else
            {
                count = lenByte;
            }

            // The loop also consumes the first non-zero byte, so the stream steps back one byte so
            // that the caller's ReadBytes starts on it.
            while (reader.ReadByte() == 0x00)
            {
                count--;
            }

            reader.BaseStream.Seek(-1, SeekOrigin.Current);
            return count;
        }

        /// <summary>
        /// Lengths are compared first, so a short read can never match.
        /// </summary>
        private static bool CompareArrays(byte[] a, byte[] b)
        {
            if (a.Length != b.Length)
            {
                return false;
            }

            for (int i = 0; i < a.Length; i++)
            {
                if (a[i] != b[i])
                {
                    return false;
                }
            }

            return true;
        }
    }
}
