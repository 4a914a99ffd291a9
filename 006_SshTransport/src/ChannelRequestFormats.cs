/*
 * Holds two separate sets of static helpers. ChannelRequestFormats fills a private table once in
 * its static constructor, mapping each channel request and field, written "request:field", to a
 * format string, and offers two byte and text helpers over ByteUtil. AlgorithmSizes gives the
 * block size and key size for each cipher name and the key size for each MAC name, throwing
 * SshException for names it does not know. The names it accepts are the wire names built in
 * AlgorithmNames, but they are compared here case-sensitively.
 */
using System;
using System.Collections;

namespace SshTransport
{
    internal sealed class ChannelRequestFormats : EmptyData
    {
        /// <summary>
        /// Filled by the static constructor, which the runtime completes before any static member
        /// of this class is used.
        /// </summary>
        private static System.Collections.Hashtable Formats = new System.Collections.Hashtable();

        static ChannelRequestFormats() {
            // Each format repeats the codes of the fields before it and appends one for this
            // field, so a field's position equals its number of codes. For example,
            // "pty-req:terminalheightrows" maps to "%s,i,i", the third field, and
            // "pty-req:terminalmodes" is the sixth.
            CollectionUtil.Put(ChannelRequestFormats.Formats, "pty-req:terminaltype", "%s");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "pty-req:terminalwidthcharacters", "%s,i");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "pty-req:terminalheightrows", "%s,i,i");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "pty-req:terminalwidthpixels", "%s,i,i,i");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "pty-req:terminalheightpixels", "%s,i,i,i,i");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "pty-req:terminalmodes", "%s,i,i,i,i,s");
            // The x11-req chain starts with code f rather than s, and its four fields run f, s, s,
            // i.
            CollectionUtil.Put(ChannelRequestFormats.Formats, "x11-req:singleconnection", "%f");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "x11-req:x11authprotocol", "%f,s");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "x11-req:x11authcookie", "%f,s,s");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "x11-req:x11screennumber", "%f,s,s,i");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "env:variablename", "%s");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "env:variablevalue", "%s,s");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "exec:command", "%s");
            // exit-status has a single field with code i, while the exit-signal chain below has
            // four fields that run s, f, s, s.
            CollectionUtil.Put(ChannelRequestFormats.Formats, "exit-status:status", "%i");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "exit-signal:signalName", "%s");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "exit-signal:coreDumped", "%s,f");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "exit-signal:errorMessage", "%s,f,s");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "exit-signal:language", "%s,f,s,s");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "subsystem:subsystem", "%s");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "xon-xoff:clientcando", "%f");
            CollectionUtil.Put(ChannelRequestFormats.Formats, "signal:signalname", "%s");
        }

        /// <summary>
        /// Runs data through ByteUtil.Digest with argument 8 and decodes the resulting bytes as
        /// UTF-8 text.
        /// </summary>
        public static System.String BytesToText(System.Byte[] data)
        {
            System.String text = ByteUtil.GetUtf8String(ByteUtil.Digest(8, data));
            return text;
        }

        /// <summary>
        /// Encodes text as UTF-8 and passes the bytes to ByteUtil.K with the same argument 8 that
        /// BytesToText uses.
        /// </summary>
        public static System.Byte[] TextToBytes(System.String text)
        {
            System.Byte[] data = ByteUtil.K(8, ByteUtil.GetUtf8Bytes(text));
            return data;
        }
    }

    /// <summary>
    /// Compares names with ordinal, case-sensitive string equality, unlike the case-insensitive
    /// matching in AlgorithmNames. A name must therefore arrive in the lowercase spelling that
    /// FilterAlgorithms returns from its supported lists; "AES128-CTR" throws here.
    /// </summary>
    internal sealed class AlgorithmSizes
    {

        /// <summary>
        /// Returns 16 for AES CBC and CTR; 8 for 3DES, CAST128, Blowfish and chacha20-poly1305; 12
        /// for the two GCM names; and 0 for arcfour. Any other name, "none" included, throws
        /// SshException, and a null name throws NullReferenceException from the first Equals call.
        /// </summary>
        public static System.Int32 GetCipherBlockSize(System.String cipher)
        {
            System.Int32 size;
            bool skip = !cipher.Equals("aes256-cbc") && !cipher.Equals("aes256-ctr") && !cipher.Equals("aes192-cbc") && !cipher.Equals("aes192-ctr") && !cipher.Equals("aes128-cbc") && !cipher.Equals("aes128-ctr");
            if (!skip)
            {
                size = 16;
            }
            else
            {
                skip = !cipher.Equals("3des-cbc") && !cipher.Equals("3des-ctr");
                if (!skip)
                {
                    size = 8;
                }
                else
                {
                    skip = !cipher.Equals("cast128-cbc");
                    if (!skip)
                    {
                        size = 8;
                    }
                    else
                    {
                        skip = !cipher.Equals("blowfish-cbc");
                        if (!skip)
                        {
                            size = 8;
                        }
                        else
                        {
                            // Arcfour is a stream cipher, so it reports 0 instead of a block
                            // length.
                            skip = !cipher.Equals("arcfour") && !cipher.Equals("arcfour128") && !cipher.Equals("arcfour256");
                            if (!skip)
                            {
                                size = 0;
                            }
                            else
                            {
                                // The GCM names get 12 here, even though their key sizes below
                                // match the other AES modes of the same width.
                                skip = !cipher.Equals("aes128-gcm@openssh.com") && !cipher.Equals("aes256-gcm@openssh.com");
                                if (!skip)
                                {
                                    size = 12;
                                }
                                else
                                {
                                    skip = !cipher.Equals("chacha20-poly1305@openssh.com");
                                    if (!skip)
                                    {
                                        size = 8;
                                    }
                                    else
                                    {
                                        System.String message = "Cipher algorithm \"" + cipher + "\" not supported.";
                                        throw new SshException(1005, message);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return size;
        }

        public static System.Int32 GetCipherKeySize(System.String cipher)
        {
            System.Int32 size;
            bool skip = !cipher.Equals("aes256-cbc") && !cipher.Equals("aes256-ctr") && !cipher.Equals("aes256-gcm@openssh.com");
            if (!skip)
            {
                size = 32;
            }
            else
            {
                skip = !cipher.Equals("aes192-cbc") && !cipher.Equals("aes192-ctr");
                if (!skip)
                {
                    size = 24;
                }
                else
                {
                    skip = !cipher.Equals("aes128-cbc") && !cipher.Equals("aes128-ctr") && !cipher.Equals("aes128-gcm@openssh.com");
                    if (!skip)
                    {
                        size = 16;
                    }
                    else
                    {
                        skip = !cipher.Equals("3des-cbc") && !cipher.Equals("3des-ctr");
                        if (!skip)
                        {
                            size = 24;
                        }
                        else
                        {
                            skip = !cipher.Equals("cast128-cbc");
                            if (!skip)
                            {
                                size = 16;
                            }
                            else
                            {
                                skip = !cipher.Equals("blowfish-cbc");
                                if (!skip)
                                {
                                    size = 16;
                                }
                                else
                                {
                                    skip = !cipher.Equals("arcfour") && !cipher.Equals("arcfour128");
                                    if (!skip)
                                    {
                                        size = 16;
                                    }
                                    else
                                    {
                                        skip = !cipher.Equals("arcfour256");
                                        if (!skip)
                                        {
                                            size = 32;
                                        }
                                        else
                                        {
                                            skip = !cipher.Equals("chacha20-poly1305@openssh.com");
                                            if (!skip)
                                            {
                                                size = 64;
                                            }
                                            else
                                            {
                                                System.String message = "Cipher algorithm \"" + cipher + "\" not supported.";
                                                throw new SshException(1005, message);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return size;
        }

        /// <summary>
        /// Matches by prefix, so the truncated "-96" names share the size of their full name; for
        /// example, "hmac-sha2-256-96" gives 32. Only the hmac-sha1 family reads shortKey,
        /// returning 16 instead of 20 when it is true. "hmac-sha2-..." does not start with
        /// "hmac-sha1", so the first test cannot capture SHA-2 names. Anything else, "none"
        /// included, throws SshException.
        /// </summary>
        public static System.Int32 GetMacKeySize(System.String mac, System.Boolean shortKey)
        {
            System.Int32 size;
            bool skip = !mac.StartsWith("hmac-sha1");
            if (!skip)
            {
                size = (shortKey ? 16 : 20);
            }
            else
            {
                skip = !mac.StartsWith("hmac-md5");
                if (!skip)
                {
                    size = 16;
                }
                else
                {
                    skip = !mac.StartsWith("hmac-sha2-256");
                    if (!skip)
                    {
                        size = 32;
                    }
                    else
                    {
                        skip = !mac.StartsWith("hmac-sha2-512");
                        if (!skip)
                        {
                            size = 64;
                        }
                        else
                        {
                            skip = !mac.StartsWith("hmac-ripemd160");
                            if (!skip)
                            {
                                size = 20;
                            }
                            else
                            {
                                System.String message = "HMAC algorithm \"" + mac + "\" not supported.";
                                throw new SshException(1005, message);
                            }
                        }
                    }
                }
            }
            return size;
        }
    }
}
