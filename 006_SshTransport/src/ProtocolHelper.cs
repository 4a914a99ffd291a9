/*
 * Encodes and decodes the packets of a client-server login and query protocol. It parses the
 * server's version-10 greeting and end-of-data packets, picks a password scramble from the
 * greeting's capability bits and plugin name, and writes the login response, SSL request, query
 * and quit commands into a caller-supplied PacketWriter. The password routines combine the server
 * seed with the password in one of three ways: a legacy arithmetic hash, SHA1, or SHA-256. A
 * separate routine XORs the password with the seed and encrypts it with RSA-OAEP. Other routines
 * map a column type name to a numeric code and derive display size, precision and scale from that
 * code. Every method is static, and IO failures are rethrown as PacketException with a numeric
 * category.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text.RegularExpressions;

namespace SshTransport
{
    internal sealed class ProtocolHelper : PacketParser
    {
        public static bool IsEnabled = true;
        /// <summary>
        /// Rewrites the builder's text in place as `text`, unless it already starts with a
        /// backtick; only the first character is tested, so the end of the text is never examined.
        /// </summary>
        public static void EnsureBacktickQuoted(SqlTextBuilder text)
        {
            bool quoted = text.StartsWith("`");
            if (quoted)
                return;
            SqlTextBuilder builder = new SqlTextBuilder();
            builder.Append("`");
            builder.Append(text.GetText());
            builder.Append("`");
            text.SetText(builder.GetText());
        }

        /// <summary>
        /// Builds the legacy scramble. It hashes the seed and the password with HashOldPassword and
        /// XORs the two hash pairs into generator states. It then steps the generator once per seed
        /// byte and XORs every output byte with one final mask. The result has the seed's length,
        /// and a password that SecurityHelpers.IsNullOrEmpty rejects yields an empty array.
        /// </summary>
        public static byte[] ScrambleOldPassword(byte[] seed, string password)
        {
            bool hasPassword = !SecurityHelpers.IsNullOrEmpty(password);
            if (!hasPassword)
                return new byte[0];
            long[] seedHash = ProtocolHelper.HashOldPassword(seed);
            long[] passwordHash;
            try
            {
                // Every whitespace character is stripped before hashing, so "a b" and "ab" produce
                // the same scramble.
                passwordHash = ProtocolHelper.HashOldPassword(SecurityHelpers.GetBytes(Regex.Replace(password, "\\s", ""), "UTF-8"));
            }
            catch (Exception)
            {
                passwordHash = new long[0];
            }
            // 1073741823 is 2^30 − 1, so both generator states stay below 2^30.
            long modulus = 1073741823L;
            long seed1 = (seedHash[0] ^ passwordHash[0]) % modulus;
            long seed2 = (seedHash[1] ^ passwordHash[1]) % modulus;
            byte[] result = new byte[seed.Length];
            for (int index = 0; index < seed.Length; ++index)
            {
                // This step must run before seed2 is updated: seed2's new value is taken from the
                // already-advanced seed1.
                seed1 = (seed1 * 3L + seed2) % modulus;
                seed2 = (seed1 + seed2 + 33L) % modulus;
                // seed1/modulus lies in [0,1), so floor(fraction*31) is 0..30 and each byte lands
                // in 64..94; for example, fraction 0.5 gives floor(15.5)=15, which becomes byte
                // 79.
                double fraction = (double)seed1 / (double)modulus;
                result[index] = (byte)((int)Math.Floor(fraction * 31.0) + 64);
            }
            // One more step advances seed1 only, and that value sets the mask.
            seed1 = (seed1 * 3L + seed2) % modulus;
            double lastFraction = (double)seed1 / (double)modulus;
            // The mask is in 0..30, so the XOR only alters the low five bits of each byte.
            byte extra = (byte)Math.Floor(lastFraction * 31.0);
            for (int index = 0; index < seed.Length; ++index)
                result[index] ^= extra;
            return result;
        }

        /// <summary>
        /// Computes SHA256(password) XOR SHA256(SHA256(SHA256(password)) followed by seed), with
        /// the password encoded as UTF-8. Any failure becomes PacketException category 4, and an
        /// empty password returns an empty array.
        /// </summary>
        public static byte[] ScrambleSha256Password(byte[] seed, string password)
        {
            bool hasPassword = !SecurityHelpers.IsNullOrEmpty(password);
            if (!hasPassword)
                return new byte[0];
            byte[] result;
            byte[] hash;
            try
            {
                byte[] passwordBytes = SecurityHelpers.GetBytes(password, "UTF-8");
                Sha256Hash sha = new Sha256Hash();
                byte[] passwordHash = sha.ComputeHash(passwordBytes);
                hash = sha.ComputeHash(passwordHash);
                PacketWriter writer = new PacketWriter();
                writer.WriteBytes(hash);
                // Here the double hash is written before the seed, the reverse of the order used
                // in ScrambleNativePassword.
                writer.WriteBytes(seed);
                hash = sha.ComputeHash(writer.GetBytes());
                result = EncodingUtil.XorBytes(passwordHash, hash);
            }
            catch (Exception ex)
            {
                throw new PacketException(4, MySqlError.GetExceptionMessage(ex));
            }
            return result;
        }

        /// <summary>
        /// Computes SHA1(password) XOR SHA1(seed followed by SHA1(SHA1(password))), with the
        /// password encoded as UTF-8. Unlike the legacy scramble, whitespace is kept. Any failure
        /// becomes PacketException category 4.
        /// </summary>
        public static byte[] ScrambleNativePassword(byte[] seed, string password)
        {
            bool hasPassword = !SecurityHelpers.IsNullOrEmpty(password);
            if (!hasPassword)
                return new byte[0];
            byte[] result;
            try
            {
                byte[] passwordBytes = SecurityHelpers.GetBytes(password, "UTF-8");
                HashAlgorithm sha = (HashAlgorithm)new SHA1Managed();
                byte[] passwordHash = sha.ComputeHash(passwordBytes);
                PacketWriter writer = new PacketWriter();
                writer.WriteBytes(seed);
                writer.WriteBytes(sha.ComputeHash(sha.ComputeHash(passwordBytes)));
                byte[] seedHash = sha.ComputeHash(writer.GetBytes());
                // 20 bytes is the SHA1 digest length, so the loop, bounded by passwordHash.Length,
                // fills every byte, and seedHash is just as long.
                byte[] scrambled = new byte[20];
                for (int index = 0; index < passwordHash.Length; ++index)
                    scrambled[index] = (byte)((uint)passwordHash[index] ^ (uint)seedHash[index]);
                result = scrambled;
            }
            catch (Exception ex)
            {
                throw new PacketException(4, MySqlError.GetExceptionMessage(ex));
            }
            return result;
        }

        /// <summary>
        /// Returns byte 4 as an unsigned value from 0 to 255, the first byte after the four leading
        /// bytes. Packets shorter than five bytes throw PacketException category 1.
        /// </summary>
        public static int ReadPacketMarker(byte[] packet, int offset)
        {
            bool longEnough = packet.Length >= 5;
            if (!longEnough)
                throw new PacketException(1, LocalizedMessages.FormatMessage("Cannot read bytes from the stream.", new object[0]));
            int marker = (int)byte.MaxValue & (int)packet[4];
            return marker;
        }

        /// <summary>
        /// Decodes the length-encoded integer whose marker is at byte 4. Marker 252 reads two
        /// little-endian bytes at 5–6, and 253 reads three bytes at 5–7. Marker 254 returns 0, and
        /// any other marker is itself the value. Trailing bytes beyond the array's end count as
        /// zero.
        /// </summary>
        public static int ReadLengthEncodedInteger(byte[] packet, int offset)
        {
            bool longEnough = packet.Length >= 5;
            if (!longEnough)
                throw new PacketException(1, LocalizedMessages.FormatMessage("Cannot read bytes from the stream.", new object[0]));
            int marker = (int)byte.MaxValue & (int)packet[4];
            int byte1;
            int byte2;
            switch (marker)
            {
                case 252:
                    byte1 = packet.Length > 5 ? (int)packet[5] : 0;
                    byte2 = packet.Length > 6 ? (int)packet[6] : 0;
                    // 65280 is 0xFF00 and 16711680 is 0xFF0000; each mask keeps a byte in its own
                    // lane, so bytes 0x34, 0x12 give 0x1234 = 4660.
                    return (int)byte.MaxValue & byte1 | 65280 & byte2 << 8;
                case 253:
                    byte1 = packet.Length > 5 ? (int)packet[5] : 0;
                    byte2 = packet.Length > 6 ? (int)packet[6] : 0;
                    int byte3 = packet.Length > 7 ? (int)packet[7] : 0;
                    return (int)byte.MaxValue & byte1 | 65280 & byte2 << 8 | 16711680 & byte3 << 16;
                case 254:
                    return 0;
                default:
                    return marker;
            }
        }

        /// <summary>
        /// Parses a greeting in this order: header, protocol byte (it must be 10), server version
        /// string, 32-bit thread id, 8 scramble bytes, one skipped byte, low capability word,
        /// charset index, status flags and high capability word. Parsing continues only if
        /// capability bit 512 is set; otherwise it throws category 4. The parsed values are passed
        /// to handshake.Initialize, and IO errors become category 1.
        /// </summary>
        public static void ReadHandshakeV10(byte[] packet, int offset, HandshakePacket handshake)
        {
            PacketReader reader = new PacketReader(packet);
            byte protocolVersion = 0;
            SqlTextBuilder serverVersion = new SqlTextBuilder();
            int threadId = 0;
            int charsetIndex = 0;
            int statusFlags = 0;
            int capabilities = 0;
            SqlTextBuilder authPluginName = new SqlTextBuilder();
            SqlTextBuilder scramble = new SqlTextBuilder();
            try
            {
                handshake.ReadHeader(reader);
                protocolVersion = (byte)reader.ReadByte();
                if ((int)protocolVersion == 10)
                {
                    serverVersion.SetText(reader.ReadString((CharsetSettings)null));
                    threadId = reader.ReadUInt32();
                    byte[] scramblePart1 = reader.ReadBytes(8);
                    scramble.SetBytes(scramblePart1, 8);
                    reader.ReadByte();
                    int lowerCapabilities = reader.ReadUInt16();
                    charsetIndex = reader.ReadByte();
                    statusFlags = reader.ReadUInt16();
                    int upperCapabilities = reader.ReadUInt16();
                    // The high word fills bits 16–31; for example, upper 0x0008 and lower 0xF7FF
                    // give 0x0008F7FF.
                    long upperShifted = (long)((int)ushort.MaxValue & upperCapabilities) << 16;
                    capabilities = (int)((uint.MaxValue) & (ulong)(upperShifted | (long)lowerCapabilities));
                    if ((capabilities & 512) > 0)
                    {
                        // A scramble length of zero is treated as 21.
                        byte scrambleLength = (byte)reader.ReadByte();
                        if ((int)scrambleLength == 0)
                            scrambleLength = (byte)21;
                        // Ten bytes are read and discarded so the second scramble part lines up.
                        reader.ReadBytes(10);
                        if ((capabilities & 32768) > 0)
                        {
                            // The second part is scrambleLength − 8, capped at 13, and one byte
                            // fewer is kept; length 21 gives 13, which keeps 12 bytes for 20
                            // scramble bytes in all. The byte after it is then consumed.
                            int remaining = (int)scrambleLength - 8;
                            if (remaining > 13)
                                remaining = 13;
                            byte[] scramblePart2 = reader.ReadBytes(remaining - 1);
                            scramble.AppendBytes(scramblePart2, remaining - 1);
                            reader.ReadByte();
                        }
                        // The plugin name is read only when bit 524288 is set; otherwise
                        // authPluginName keeps its freshly constructed text.
                        if ((capabilities & 524288) > 0)
                            authPluginName.SetText(reader.ReadNullTerminatedString((CharsetSettings)null, false));
                    }
                    else
                        throw new PacketException(4, LocalizedMessages.FormatMessage("The protocol version must greater than 4.1.", new object[0]));
                }
                else
                    throw new PacketException(4, LocalizedMessages.FormatMessage("The driver supports only version 10 of the protocol.", new object[0]));
                byte[] scrambleBytes = scramble.GetBytes();
                int scrambleSize = scramble.GetLength();
                handshake.Initialize(protocolVersion, serverVersion.GetText(), threadId, scrambleBytes, scrambleSize, capabilities, charsetIndex, statusFlags, authPluginName.GetText());
            }
            catch (IOException ex)
            {
                throw new PacketException(1, MySqlError.GetExceptionMessage(ex));
            }
        }

        /// <summary>
        /// Reads an end-of-data packet, whose first byte after the header must be 254; any other
        /// byte throws category 1. The warning count and status flags are read only if more bytes
        /// remain, and otherwise both are passed to SetFlags as 0.
        /// </summary>
        public static void ReadEofPacket(byte[] packet, int offset, FlagsPacket eof)
        {
            PacketReader reader = new PacketReader(packet);
            short warningCount = 0;
            short statusFlags = 0;
            try
            {
                eof.ReadHeader(reader);
                int header = reader.ReadByte();
                if (header == 254)
                {
                    if (reader.HasMoreBytes())
                    {
                        warningCount = (short)reader.ReadUInt16();
                        statusFlags = (short)reader.ReadUInt16();
                    }
                    eof.SetFlags(warningCount, statusFlags);
                }
                else
                    throw new PacketException(1, LocalizedMessages.FormatMessage("Invalid packet header.", new object[0]));
            }
            catch (IOException ex)
            {
                throw new PacketException(1, MySqlError.GetExceptionMessage(ex));
            }
        }

        /// <summary>
        /// Writes the 32-byte prefix that WriteHandshakeResponse also starts with: flags (4 bytes),
        /// maximum packet size (4), the byte 8, and 23 zero bytes.
        /// </summary>
        public static void WriteSslRequestPacket(int clientFlags, int maxPacketSize, PacketWriter writer)
        {
            try
            {
                byte[] filler = new byte[23];
                writer.WriteUInt32(clientFlags);
                writer.WriteUInt32(maxPacketSize);
                writer.WriteByte(8);
                writer.WriteBytes(filler);
            }
            catch (IOException ex)
            {
                throw new PacketException(1, MySqlError.GetExceptionMessage(ex));
            }
        }

        /// <summary>
        /// Without capability bit 524288, the SHA1 scramble is always used. With it, the scramble
        /// is chosen by pluginName, and an unknown name throws category 4 before anything is
        /// written. The method then writes the shared 32-byte prefix, the user name, the auth data,
        /// an optional database and, under the plugin bit, the plugin name.
        /// </summary>
        public static void WriteHandshakeResponse(string pluginName, byte[] seed, int seedLength, int capabilities, int clientFlags, int maxPacketSize, string user, string password, string database, PacketWriter writer)
        {
            bool pluginAuth = (capabilities & 524288) > 0;
            byte[] authData;
            if (!pluginAuth)
                authData = ProtocolHelper.ScrambleNativePassword(seed, password);
            else if (PacketParser.NativePasswordPlugin.Equals(pluginName))
                authData = ProtocolHelper.ScrambleNativePassword(seed, password);
            else if (PacketParser.OldPasswordPlugin.Equals(pluginName))
                authData = ProtocolHelper.ScrambleOldPassword(seed, password);
            else if (PacketParser.Sha256PasswordPlugin.Equals(pluginName))
                authData = ProtocolHelper.ScrambleSha256Password(seed, password);
            else
                throw new PacketException(4, LocalizedMessages.FormatMessage("The authentication plugin '{0}' is not supported.", new object[] { pluginName }));
            byte[] filler = new byte[23];
            int authLength = authData.Length;
            try
            {
                SqlTextBuilder passwordText = new SqlTextBuilder();
                writer.WriteUInt32(clientFlags);
                writer.WriteUInt32(maxPacketSize);
                writer.WriteByte(8);
                writer.WriteBytes(filler);
                writer.WriteNullTerminatedString(user, (CharsetSettings)null);
                passwordText.SetText(password);
                // Auth data is written only for non-empty password text. Bit 2097152 selects a
                // length-encoded size prefix, and otherwise bit 32768 selects a one-byte size.
                // Failing both, the raw bytes are written followed by "\0". An empty password is
                // sent as a single 0 byte.
                if (passwordText.GetLength() > 0)
                {
                    if ((capabilities & 2097152) > 0)
                    {
                        writer.WriteLengthEncodedInteger((long)authLength);
                        writer.WriteBytes(authData);
                    }
                    else if ((capabilities & 32768) > 0)
                    {
                        // The one-byte size suits a 20-byte SHA1 scramble, since WriteByte
                        // receives authLength directly.
                        writer.WriteByte(authLength);
                        writer.WriteBytes(authData);
                    }
                    else
                    {
                        writer.WriteBytes(authData);
                        writer.WriteString("\0", (CharsetSettings)null);
                    }
                }
                else
                    writer.WriteByte(0);
                // The database is sent only if the ConnectWithDb bit is set and the name is
                // non-empty.
                if ((capabilities & (int)CapabilityFlags.ConnectWithDb) > 0 && !SecurityHelpers.IsNullOrEmpty(database))
                    writer.WriteNullTerminatedString(database, (CharsetSettings)null);
                // Without the plugin bit, the method returns here and no plugin name is written.
                if ((capabilities & 524288) <= 0)
                    return;
                writer.WriteNullTerminatedString(pluginName, (CharsetSettings)null);
            }
            catch (IOException ex)
            {
                throw new PacketException(1, MySqlError.GetExceptionMessage(ex));
            }
        }

        /// <summary>
        /// The quit command is the single byte 1; IO errors become category 3.
        /// </summary>
        public static void WriteQuitCommand(PacketWriter writer)
        {
            try
            {
                writer.WriteByte(1);
            }
            catch (IOException ex)
            {
                throw new PacketException(3, MySqlError.GetExceptionMessage(ex));
            }
        }

        /// <summary>
        /// The query command is byte 3 followed by the SQL text encoded with the given charset; IO
        /// errors become category 3.
        /// </summary>
        public static void WriteQueryCommand(string sql, CharsetSettings charset, PacketWriter writer)
        {
            try
            {
                writer.WriteByte(3);
                writer.WriteString(sql, charset);
            }
            catch (IOException ex)
            {
                throw new PacketException(3, MySqlError.GetExceptionMessage(ex));
            }
        }

        /// <summary>
        /// Normalizes the name, then tests it in order, so the first test that Matches accepts
        /// decides the code; an unrecognized name maps to 254. For unsigned types 500 is added, so
        /// an unsigned INT yields 3 + 500 = 503.
        /// </summary>
        public static int GetColumnTypeCode(string typeName, bool isUnsigned)
        {
            SqlTextBuilder builder = new SqlTextBuilder();
            builder.SetText(typeName);
            builder.Normalize();
            int typeCode;
            if (builder.Matches("CHAR"))
                typeCode = 254;
            else if (builder.Matches("VARCHAR"))
                typeCode = 15;
            else if (builder.Matches("DATE"))
                typeCode = 10;
            else if (builder.Matches("DATETIME"))
                typeCode = 12;
            else if (builder.Matches("NUMERIC") || builder.Matches("DECIMAL") || builder.Matches("DEC") || builder.Matches("FIXED"))
                typeCode = 246;
            else if (builder.Matches("YEAR"))
                typeCode = 13;
            else if (builder.Matches("TIME"))
                typeCode = 11;
            else if (builder.Matches("TIMESTAMP"))
                typeCode = 7;
            else if (builder.Matches("SET"))
                typeCode = 248;
            else if (builder.Matches("ENUM"))
                typeCode = 247;
            else if (builder.Matches("BIT"))
                typeCode = 16;
            else if (builder.Matches("TINYINT") || builder.Matches("BOOL") || builder.Matches("BOOLEAN"))
                typeCode = 1;
            else if (builder.Matches("SMALLINT"))
                typeCode = 2;
            else if (builder.Matches("MEDIUMINT"))
                typeCode = 9;
            else if (builder.Matches("INT") || builder.Matches("INTEGER"))
                typeCode = 3;
            else if (builder.Matches("BIGINT"))
                typeCode = 8;
            else if (builder.Matches("FLOAT"))
                typeCode = 4;
            else if (builder.Matches("DOUBLE"))
                typeCode = 5;
            else if (builder.Matches("REAL"))
                typeCode = 5;
            else if (builder.Matches("TEXT") || builder.Matches("TINYTEXT") || builder.Matches("MEDIUMTEXT") || builder.Matches("LONGTEXT"))
                typeCode = 254;
            else if (builder.Matches("BLOB"))
                typeCode = 252;
            else if (builder.Matches("LONGBLOB") || builder.Matches("BINARY") || builder.Matches("VARBINARY"))
                typeCode = 251;
            else if (builder.Matches("MEDIUMBLOB"))
                typeCode = 250;
            else if (builder.Matches("TINYBLOB"))
                typeCode = 249;
            else
                typeCode = 254;
            if (!isUnsigned)
                return typeCode;
            else
                return typeCode + 500;
        }

        /// <summary>
        /// Looks up a display width by type code: for example, 1 gives 3, 3 gives 10 and 8 gives
        /// 19. Any unlisted code, including the 500-shifted unsigned codes, gives -1.
        /// </summary>
        public static int GetDisplaySize(int typeCode)
        {
            int size = -1;
            int code = typeCode;
            switch (code)
            {
                case 1:
                    size = 3;
                    break;
                case 2:
                    size = 5;
                    break;
                case 3:
                    size = 10;
                    break;
                case 4:
                    size = 12;
                    break;
                case 5:
                    size = 22;
                    break;
                case 7:
                case 17:
                    size = 19;
                    break;
                case 8:
                    size = 19;
                    break;
                case 9:
                    size = 7;
                    break;
                case 10:
                    size = 10;
                    break;
                case 11:
                case 19:
                    size = 8;
                    break;
                case 12:
                case 18:
                    size = 19;
                    break;
            }
            return size;
        }

        /// <summary>
        /// Returns {columnSize, precision, scale} for a type name. The code is computed as signed,
        /// so the 500 offset never applies. Numeric text is parsed with SecurityHelpers.ParseInt,
        /// whose second argument is a per-type default.
        /// </summary>
        public static int[] GetColumnDimensions(string typeName, string length, string precisionText, string scaleText)
        {
            int typeCode = ProtocolHelper.GetColumnTypeCode(typeName, false);
            int columnSize;
            int precision;
            int scale;
            switch (typeCode)
            {
                case 0:
                case 246:
                    // For decimal types, size and precision share the parsed precision, and scale
                    // is parsed separately, both with 12 as ParseInt's second argument.
                    columnSize = precision = SecurityHelpers.ParseInt(precisionText, 12);
                    scale = SecurityHelpers.ParseInt(scaleText, 12);
                    break;
                case 4:
                    columnSize = precision = SecurityHelpers.ParseInt(precisionText, 12);
                    // For FLOAT and DOUBLE, scale is half the precision under integer division; a
                    // precision of 10 gives 5, and 7 gives 3.
                    scale = precision / 2;
                    break;
                case 5:
                    columnSize = precision = SecurityHelpers.ParseInt(precisionText, 22);
                    scale = precision / 2;
                    break;
                case 10:
                case 12:
                case 14:
                case 18:
                    // Date and datetime codes use GetDisplaySize(12), which is 19, with zero
                    // precision and scale.
                    columnSize = ProtocolHelper.GetDisplaySize(12);
                    precision = scale = 0;
                    break;
                case 11:
                case 19:
                    // Time codes use GetDisplaySize(11), which is 8.
                    columnSize = ProtocolHelper.GetDisplaySize(11);
                    precision = scale = 0;
                    break;
                case 249:
                case 250:
                case 251:
                case 252:
                    // Blob and binary codes all report 65535 as their size.
                    columnSize = (int)ushort.MaxValue;
                    precision = scale = 0;
                    break;
                case 15:
                case 253:
                case 254:
                    // string.Equals is case-sensitive, so only the exact lowercase "longtext" gets
                    // int.MaxValue; "LONGTEXT" falls back to ParseInt(length, 2000).
                    columnSize = typeName.Equals("longtext") ? int.MaxValue : SecurityHelpers.ParseInt(length, 2000);
                    precision = scale = 0;
                    break;
                case 7:
                case 17:
                    columnSize = ProtocolHelper.GetDisplaySize(12);
                    precision = scale = 0;
                    break;
                case 13:
                    // Year passes code 3 to GetDisplaySize, so both size and precision become 10.
                    columnSize = precision = ProtocolHelper.GetDisplaySize(3);
                    scale = 0;
                    break;
                default:
                    columnSize = precision = SecurityHelpers.ParseInt(precisionText, 2000);
                    scale = SecurityHelpers.ParseInt(scaleText, 0);
                    break;
                case 1:
                case 2:
                case 3:
                case 8:
                case 9:
                    // For integer types, the display size becomes ParseInt's second argument;
                    // SMALLINT, for example, passes 5.
                    int defaultSize = ProtocolHelper.GetDisplaySize(typeCode);
                    columnSize = precision = SecurityHelpers.ParseInt(precisionText, defaultSize);
                    scale = SecurityHelpers.ParseInt(scaleText, 0);
                    break;
            }
            return new int[3] { columnSize, precision, scale };
        }

        /// <summary>
        /// Appends a 0 byte to the password, XORs the result with the seed through
        /// EncodingUtil.XorBytes, then RSA-encrypts it with the given public key using OAEP with
        /// SHA1 as the MGF1 hash. Exceptions from the cipher are not wrapped here.
        /// </summary>
        public static byte[] EncryptPasswordWithRsa(byte[] password, byte[] seed, byte[] publicKey)
        {
            PacketWriter writer = new PacketWriter();
            writer.WriteBytes(password);
            writer.WriteByte(0);
            byte[] passwordBytes = writer.GetBytes();
            byte[] xored = EncodingUtil.XorBytes(passwordBytes, seed);
            RsaOaepCipher cipher = new RsaOaepCipher();
            cipher.SetInput(xored, 0, xored.Length);
            cipher.SetPublicKey(publicKey);
            // Key format 0 is set together with the key and must come before Encrypt, as must both
            // Config settings.
            cipher.SetKeyFormat(0);
            cipher.Config("UseOAEP=true");
            cipher.Config("MGF1HashAlgorithm=SHA1");
            cipher.Encrypt();
            byte[] encrypted = cipher.GetOutput();
            return encrypted;
        }

        /// <summary>
        /// Legacy hash. For each byte, nr is mixed with ((nr &amp; 63) + add) * byte + (nr &lt;&lt;
        /// 8), nr2 is increased by (nr2 &lt;&lt; 8) XOR nr, and add grows by the byte value. Both
        /// results are masked to 31 bits, and empty input returns the masked starting values.
        /// </summary>
        private static long[] HashOldPassword(byte[] data)
        {
            long nr = 1345345333L;
            long nr2 = 305419889L;
            long add = 7L;
            int length = data.Length;
            int index = 0;
            while (index < length)
            {
                byte current = data[index];
                // The mask turns the byte into an unsigned value from 0 to 255 before it is used
                // in the arithmetic.
                long value = (long)(int)byte.MaxValue & (long)current;
                nr ^= ((nr & 63L) + add) * value + (nr << 8);
                nr2 += (nr2 << 8 ^ nr);
                add += value;
                ++index;
            }
            return new long[2] { nr & (long)int.MaxValue, nr2 & (long)int.MaxValue };
        }
    }
}
