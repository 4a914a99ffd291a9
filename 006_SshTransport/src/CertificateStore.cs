/*
 * Reads key and certificate material in several encodings (PEM armor, bare base64 DER, SSH2 public
 * text, PuTTY, XML key values, OpenSSH and PKCS#8 private keys) into one in-memory store, then
 * answers lookups and exports over it. Load stores the passphrase and format, and LoadData routes
 * the text through DecodeKey/DecodeKeyBytes and the format-specific decoders. Those decoders fill
 * two pieces of shared state: the Entries list of certificate entries and the single Key. When a
 * load yields a private key but no certificate, a self-signed certificate is generated so that
 * lookups have an entry to return. SearchEntries, GetCertificateContext and ExportCertificate each
 * pick an entry by alias, name, serial or encoded bytes, then report or export it, falling back to
 * Key where they check for it. Load must run before any lookup; a second Load appends entries and
 * replaces Key only if it decodes a key.
 */
namespace SshTransport;

using System;
using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

internal class CertificateStore : CryptoConstants, ICertificateStore
{

    /// <summary>
    /// Each key decoded in LoadData replaces this, so with several key blocks only the last
    /// remains; a later load that decodes only certificates leaves it unchanged.
    /// </summary>
    protected internal IKeyPair Key = null;
    /// <summary>
    /// Passed unchanged as the password argument to every key constructor and key decoder called
    /// from this class.
    /// </summary>
    protected internal string Password = "";
    /// <summary>
    /// Set by Load before parsing. It decrypts encrypted private keys, and its emptiness decides
    /// whether a PEM block with no type word is treated as PRIVATE or PUBLIC.
    /// </summary>
    protected internal string Passphrase = "";
    /// <summary>
    /// Holds StoreEntry objects in load order; no method of this class removes or clears them, so
    /// repeated loads accumulate entries.
    /// </summary>
    protected internal ObjectList2 Entries = new ObjectList2();
    /// <summary>
    /// Overwritten by SearchEntries with the subject name of the certificate it reports.
    /// </summary>
    protected internal string Alias = "";
    protected internal int FormatId = 0;
    /// <summary>
    /// Overwritten by every SearchEntries call with the encoded value of the result it returns.
    /// </summary>
    protected internal byte[] CachedData = CryptoConstants.EmptyBytes;
    protected internal byte[] EncodedKey = CryptoConstants.EmptyBytes;
    /// <summary>
    /// Filled only for public-key input; once non-empty, SearchEntries reports this key instead of
    /// any certificate entry.
    /// </summary>
    protected internal byte[] PublicKeyBytes = CryptoConstants.EmptyBytes;

    protected internal string DecodedText = null; // This is used for storing the original text copy of the current certificate;

    protected internal CertificateStore() : base(new object())
    {
    }
    
    /// <summary>
    /// The passphrase is stored before LoadData runs because LoadData and the decoders read the
    /// field rather than a parameter.
    /// </summary>
    public virtual void Load(int format, byte[] data, string passphrase)
    {
        Passphrase = passphrase;
        FormatId = format;
        LoadData(format, data);
    }

    /// <summary>
    /// Only DecodedText is cleared; Entries, Key and PublicKeyBytes keep their loaded values.
    /// </summary>
    public virtual void Reset()
    {
        DecodedText = null;
    }

    /// <summary>
    /// First tries PEM blocks anywhere in the text; if none match, falls back to a parser chosen by
    /// format number, and finally adds a generated certificate for a lone private key.
    /// </summary>
    private void LoadData(int format, byte[] data)
    {
        string text;

        text = StringHelper.GetString(data);
        // These format numbers arrive base64-wrapped: the wrapped text is kept in DecodedText, and
        // the decoded bytes replace both data and text for all parsing below.
        if (format == 6 || format == 8 || format == 13 || format == 14 || format == 16)
        {
            DecodedText = text;
            data = CryptoHelper.Base64Decode(text);
            text = StringHelper.ToText(data);
        }
    
        if (!StringHelper.IsEmpty(text))
        {
            // The entry count before this load lets the end of the method tell whether this load
            // added any certificate.
            int count = Entries.Size();
            var match = CryptoHelper.PemPattern.Match(text);

            if (match.Success())
            {
                do
                {
                    // Judging by their use here, group 0 is the whole armored block, 3 the block
                    // type word, 5 the key label, 7 the key kind, 8 the header lines and 9 the
                    // base64 body.
                    var block = match.Group(0);
                    var blockType = match.Group(3);
                    var keyLabel = match.Group(5);
                    var keyKind = match.Group(7);
                    var headers = match.Group(8);
                    var content = match.Group(9);
                    // A block with no type word is rejected for formats 6 to 9. For 10 and 13 the
                    // label is built from the matched kind before keyKind is overwritten, so a
                    // kind of PUBLIC gives "SSH2 PUBLIC", which DecodeKeyBytes parses as an SSH
                    // public blob.
                    if (blockType == null || blockType.Length == 0)
                    {
                        switch (format)
                        {
                            case 6:
                            case 7:
                            case 8:
                            case 9:
                                throw new CryptoWrapException(271, "Cannot open certificate store: public key encoding method is unknown.");
                            case 10:
                            case 13:
                                keyLabel = "SSH2 " + keyKind;
                                break;
                        }

                        // With a non-empty passphrase the kind becomes PRIVATE, which steers
                        // DecodeKeyBytes into its private-key branches; otherwise it becomes
                        // PUBLIC.
                        keyKind = ((Passphrase != null && Passphrase.Length > 0) ? "PRIVATE" : "PUBLIC");
                    }

                    // CERTIFICATE blocks become entries named by their subject; every other block
                    // is decoded into Key, so a single text can yield both certificates and a key.
                    if (blockType != null && PathHelpers.EqualsIgnoreCase(blockType, "CERTIFICATE"))
                    {
                        StoreEntry entry = new StoreEntry();
                        entry.Certificate = LoadCertificate(CryptoHelper.DecodeBase64(StringHelper.ToBytes(content)));
                        entry.Alias = GetCommonName(entry.Certificate);

                        this.Entries.Add(entry);
                    }
                    else
                    {
                        if (StringHelper.EqualsIgnoreCase(keyKind, "PUBLIC"))
                        {
                            // The whole armored block is kept; SearchEntries later matches it with
                            // PemPattern again and hashes the decoded body.
                            this.PublicKeyBytes = StringHelper.ToBytes(block);
                        }

                        // The body is still base64 text here; DecodeKeyBytes decodes it.
                        Key = DecodeKey(content, Passphrase, headers, keyKind, keyLabel, Password);
                    }
                }
                while (match.NextMatch());
            }
            else if (format == 8 || format == 9)
            {
                try
                {
                    StoreEntry entry;

                    entry = new StoreEntry();
                    entry.Certificate = LoadCertificate(CryptoHelper.DecodeBase64(data));
                    entry.Alias = GetCommonName(entry.Certificate);
                    Entries.Add((object)entry);
                }
                catch (CryptoWrapException ex)
                {
                    throw new CryptoWrapException(ex, 271, "Invalid certificate.");
                }
            }
            else if (format == 13 || format == 10)
            {
                // If the SSH2 text pattern matches, group 6 is taken as the base64 key body;
                // otherwise the whole data is assumed to be that body.
                var sshMatch = CryptoHelper.Ssh2Pattern.Match(text);

                if (sshMatch.Success())
                {
                    text = sshMatch.Group(6);
                    data = StringHelper.ToBytes(text);
                }

                // PublicKeyBytes keeps the still-encoded body, so SearchEntries can hash the
                // decoded key bytes later.
                this.PublicKeyBytes = data;
                Key = DecodeKeyBytes(data, "", "", "PUBLIC", "SSH2 PUBLIC", Password);
            }
            else if (format == 14 || format == 15)
            {
                // PuTTY text is accepted only when the whole PuttyPattern matches; any other text
                // for formats 14 and 15 is an error.
                var puttyMatch = CryptoHelper.PuttyPattern.Match(text);
        
                if (puttyMatch.Success())
                {
                    Key = ReadPuttyKey(puttyMatch, Passphrase, Password);
                }
                else
                {
                    throw new CryptoWrapException(271, "Cannot open certificate store: PPK encoding method is unknown.");
                }
            }
            else if (format == 16 || format == 17)
            {
                // XML is parsed only when one of these element names occurs in the text.
                // Certificates go straight into Entries; of the keys found, only the first in
                // document order becomes Key.
                if (text.IndexOf("DSAKeyValue") >= 0 || text.IndexOf("RSAKeyValue") >= 0 || text.IndexOf("X509Data") >= 0)
                {
                    XmlKeyReader reader;

                    reader = new XmlKeyReader(null, new object());
                    reader.SetOption(true);
                    reader.Parse(text);
                    var keys = new ObjectList2();
                    ReadXmlKeys(reader.Root, Password, Entries, keys);

                    // The load fails only when the walk found neither a certificate nor a key.
                    if (Entries.Size() <= 0 && keys.Size() <= 0)
                    {
                        throw new CryptoWrapException(271, "Cannot open certificate store: XML encoding method is unknown.");
                    }

                    if (keys.Size() > 0)
                    {
                        Key = (IKeyPair)keys.GetAt(0);
                    }
                }
                else
                {
                    throw new CryptoWrapException(271, "Cannot open certificate store: XML encoding method is unknown.");
                }
            }
            else if (format == 7 || format == 6)
            {
                // Formats 6 and 7 without PEM armor fall back to reading the data as a base64 DER
                // certificate.
                try
                {
                    var entry = new StoreEntry();
                    entry.Certificate = LoadCertificate(CryptoHelper.DecodeBase64(data));
                    entry.Alias = GetCommonName(entry.Certificate);
                    Entries.Add((object)entry);
                }
                catch (CryptoWrapException)
                {
                    throw new CryptoWrapException(271, "Cannot open certificate store: could not read store data.");
                }
            }
            else
            {
                // Any other format number whose text has no PEM block is rejected.
                throw new CryptoWrapException(271, "Cannot open certificate store: could not read store data.");
            }
        
            // A key entry is generated only when this load added no entries and the key has a
            // private part. For example, a PEM text holding just an RSA PRIVATE block leaves the
            // count unchanged, so one self-signed entry flagged IsKeyEntry is added, and
            // SearchEntries then reports HasPrivateKey as true for it.
            if (Entries.Size() == count && Key != null && Key.GetPrivateKey() != null)
            {
                var entry = new StoreEntry();
                entry.Certificate = CreateSelfSignedCertificate(Key);
                var hex = StringHelper.ToHex(this.GetCertificateBytes(entry.Certificate));
                entry.Alias = GetCommonName(entry.Certificate);
                entry.IsKeyEntry = true;
                Entries.Add(entry);
            }
        }
    }

    /// <summary>
    /// Algorithm 2 builds a DSA key and 3 an EC key; any other value is treated as RSA, so the
    /// parameter casts throw InvalidCastException if the key holds a different type. The subject is
    /// "CN=pem_key_" plus a fresh id, and a CryptographicException from signing is wrapped in
    /// CryptoWrapException.
    /// </summary>
    private static Certificate CreateSelfSignedCertificate(IKeyPair keyPair)
    {
        var certificate = new Certificate();
        object key = null;
        if (keyPair.GetAlgorithm() == 2)
        {
            key = CryptoHelper.CreateDsaKey((DsaPrivateKeyParameters)keyPair.GetPrivateKey(), (DsaPublicKeyParameters)keyPair.GetPublicKey());
        }
        else if (keyPair.GetAlgorithm() == 3)
        {
            key = CryptoHelper.CreateEcKey((EcPrivateKeyParameters)keyPair.GetPrivateKey(), (EcPublicKeyParameters)keyPair.GetPublicKey());
        }
        else
        {
            key = CryptoHelper.CreateRsaKey((RsaPrivateKeyParameters)keyPair.GetPrivateKey(), (RsaPublicKeyParameters)keyPair.GetPublicKey());
        }

        try
        {
            certificate.Structure = CryptoHelper.CreateSelfSigned(key, "CN=pem_key_" + StringHelper.NewId(), 1, 0, 365, null, null, "SHA1");
            return certificate;
        }
        catch (CryptographicException ex)
        {
            throw new CryptoWrapException(ex);
        }
    }

    private static Certificate LoadCertificate(byte[] data)
    {
        var certificate = new Certificate();
        certificate.Load(data);
        return certificate;
    }

    /// <summary>
    /// Walks the XML tree depth first. X509Data nodes add certificate entries, RSAKeyValue and
    /// DSAKeyValue nodes add keys, and any other node is recursed into in child order, so both
    /// lists keep document order. A null node ends the walk.
    /// </summary>
    private static void ReadXmlKeys(XmlKeyNode node, string password, ObjectList2 certificates, ObjectList2 keys)
    {
        if (node == null)
        {
            return;
        }

        XmlKeyNode child;

        if (node.IsNamed("X509Data"))
        {
            // Only the first X509Certificate child is read; an X509Data node without one adds
            // nothing.
            var certificateNode = node.FindChild("X509Certificate");

            if (certificateNode != null)
            {
                var entry = new StoreEntry();
                entry.Certificate = LoadCertificate(StringHelper.FromBase64(certificateNode.GetText()));
                entry.Alias = GetCommonName(entry.Certificate);
                certificates.Add((object)entry);
            }
        }
        else if (node.IsNamed("RSAKeyValue"))
        {
            // Only the listed children are read; any other child is ignored, and a missing one
            // leaves its parameter null in the struct handed to RsaKey.
            var rsaParameters = default(System.Security.Cryptography.RSAParameters);
            for (int i = 0; i < node.ChildCount(); i++)
            {
                child = node.GetChild(i);
                if (child.IsNamed("Modulus"))
                {
                    rsaParameters.Modulus = StringHelper.FromBase64(child.GetText());
                }
                else if (child.IsNamed("Exponent"))
                {
                    rsaParameters.Exponent = StringHelper.FromBase64(child.GetText());
                }
                else if (child.IsNamed("D"))
                {
                    rsaParameters.D = StringHelper.FromBase64(child.GetText());
                }
                else if (child.IsNamed("P"))
                {
                    rsaParameters.P = StringHelper.FromBase64(child.GetText());
                }
                else if (child.IsNamed("Q"))
                {
                    rsaParameters.Q = StringHelper.FromBase64(child.GetText());
                }
                else if (child.IsNamed("InverseQ"))
                {
                    rsaParameters.InverseQ = StringHelper.FromBase64(child.GetText());
                }
            }

            keys.Add(new RsaKey(rsaParameters, password));
        }
        else if (node.IsNamed("DSAKeyValue"))
        {
            // As with RSA, only P, Q, G, Y and X are read; other children are ignored and missing
            // ones stay null.
            var dsaParameters = default(DSAParameters);
            for (int i = 0; i < node.ChildCount(); i++)
            {
                child = node.GetChild(i);
                if (child.IsNamed("P"))
                {
                    dsaParameters.P = StringHelper.FromBase64(child.GetText());
                }
                else if (child.IsNamed("Q"))
                {
                    dsaParameters.Q = StringHelper.FromBase64(child.GetText());
                }
                else if (child.IsNamed("G"))
                {
                    dsaParameters.G = StringHelper.FromBase64(child.GetText());
                }
                else if (child.IsNamed("Y"))
                {
                    dsaParameters.Y = StringHelper.FromBase64(child.GetText());
                }
                else if (child.IsNamed("X"))
                {
                    dsaParameters.X = StringHelper.FromBase64(child.GetText());
                }
            }

            keys.Add(new DsaKey(dsaParameters, password));
        }
        else
        {
            for (int i = 0; i < node.ChildCount(); i++)
            {
                ReadXmlKeys(node.GetChild(i), password, certificates, keys);
            }
        }
    }

    /// <summary>
    /// Match group 3 is taken as the encryption name, group 6 as the public blob and group 8 as the
    /// private blob, both base64.
    /// </summary>
    private static IKeyPair ReadPuttyKey(KeyDataReader match, string passphrase, string password)
    {
        var encryption = match.Group(3);
        var publicText = match.Group(6);
        var privateText = match.Group(8);
        // Only the private blob is decrypted, using the passphrase and the encryption name from
        // the match; the public blob is just decoded.
        var privateReader = new ByteWriter(CryptoHelper.DecryptPuttyKey(CryptoHelper.DecodeBase64(StringHelper.ToBytes(privateText)), passphrase, encryption));
        var publicReader = new ByteWriter(CryptoHelper.DecodeBase64(StringHelper.ToBytes(publicText)));
        var algorithm = "";

        try
        {
            // The public blob begins with the algorithm name string. Both readers are then handed
            // to the key constructor, which reads the remaining fields.
            algorithm = publicReader.ReadString();
        }
        catch (CryptoWrapException ex)
        {
            throw new CryptoWrapException(ex, 271, "Cannot open certificate store: unknown key structure. Please verify that the PEM data is correctly encoded.");
        }

        if (PathHelpers.EqualsIgnoreCase(algorithm, "ssh-rsa"))
        {
            return new OpenSshRsaPublicKey(publicReader, privateReader, password);
        }

        if (PathHelpers.EqualsIgnoreCase(algorithm, "ssh-dss"))
        {
            return new OpenSshDsaPublicKey(publicReader, privateReader, password);
        }

        throw new CryptoWrapException(271, "Cannot open certificate store: unrecognized SSH public key algorithm.");
    }

    /// <summary>
    /// Converts the PEM body text to bytes; base64 decoding happens in DecodeKeyBytes.
    /// </summary>
    private static IKeyPair DecodeKey(string content, string passphrase, string headers, string kind, string label, string password)
    {
        var result = DecodeKeyBytes(StringHelper.ToBytes(content), passphrase, headers, kind, label, password);
        return result;
    }

    /// <summary>
    /// Chooses a key parser from the label, and from the kind and any DEK-Info header. Every path
    /// ends either with a key or with a CryptoWrapException.
    /// </summary>
    private static IKeyPair DecodeKeyBytes(byte[] data, string passphrase, string headers, string kind, string label, string password)
    {
        byte[] EncIV = null;
        string DEK_Info = null;
        // True exactly when kind equals PRIVATE, ignoring case; it gates the private-key branches
        // in the final else, and the public labels are tried only when it is false.
        bool isPublicKey = kind != null && PathHelpers.EqualsIgnoreCase(kind, "PRIVATE");
        IKeyPair ret = null;

        if (headers != null && headers.Length > 0)
        {
            // Each header match gives a name in group 1 and a value in group 2; empty values are
            // skipped and only DEK-Info is used.
            var headerMatch = CryptoHelper.HeaderPattern.Match(headers);

            if (headerMatch.Success())
            {
                do
                {
                    var name = headerMatch.Group(1);
                    var value = headerMatch.Group(2);

                    if (value != null && value.Length > 0)
                    {
                        value = value.Trim();
                        if (PathHelpers.EqualsIgnoreCase(name, "DEK-Info"))
                        {
                            // DEK-Info is "cipher,hex IV". The IV length follows the hex text, so a
                            // header with no comma makes parts[1] fail.
                            var parts = StringHelper.Split(value, ",", true);
                            DEK_Info = parts[0];
                            EncIV = StringHelper.HexToBytes(parts[1].Length / 2, StringHelper.ToBytes(parts[1]));
                        }
                    }
                }
                while (headerMatch.NextMatch());
            }
        }

        // Every branch below works on decoded bytes, so callers must pass base64 text bytes.
        data = CryptoHelper.DecodeBase64(data);

        if (PathHelpers.EqualsIgnoreCase(label, "SSH2 ENCRYPTED PRIVATE"))
        {
            // The data starts with a fixed integer, then a length that is read only to move past
            // it, the algorithm descriptor, the cipher name (stored in DEK_Info) and the encrypted
            // key bytes.
            var reader = new ByteWriter(data);

            if (reader.ReadInt() != 1064303083)
            {
                throw new CryptoWrapException(271, "Cannot open certificate store: invalid header in \"" + label + "\" data.");
            }

            int length = reader.ReadInt();
            var algorithm = reader.ReadString();
            DEK_Info = reader.ReadString();
            data = reader.ReadBytes();

            // Decrypted with the passphrase and the cipher name taken from the blob itself; no IV
            // is supplied here.
            data = CryptoHelper.DecryptKey(data, passphrase, DEK_Info, (byte[])null, true);

            // The algorithm descriptor is lowercased and matched by prefix; a descriptor matching
            // none of the prefixes leaves ret null and ends in the final exception.
            algorithm = algorithm.ToLower();
            if (algorithm.StartsWith("if-modn{sign{rsa"))
            {
                ret = new SshRsaPrivateKey(data, password);
            }
            else if (algorithm.StartsWith("dl-modp{sign{dsa"))
            {
                ret = new SshDsaPrivateKey(data, password);
            }
            else if (algorithm.StartsWith("ec-modp"))
            {
                ret = new SshEcPrivateKey(data, password);
            }
        }
        else if (PathHelpers.EqualsIgnoreCase(label, "SSH2 PUBLIC"))
        {
            // SSH2 public blobs return directly. The first string names the algorithm, and ECDSA
            // is matched by prefix so that any curve suffix is accepted.
            var reader = new ByteWriter(data);
            var algorithm = "";

            try
            {
                algorithm = reader.ReadString();
            }
            catch (CryptoWrapException ex)
            {
                throw new CryptoWrapException(ex, 271, "Cannot open certificate store: unknown key structure. Please verify that the PEM data is correctly encoded.");
            }

            if (PathHelpers.EqualsIgnoreCase(algorithm, "ssh-rsa"))
            {
                return new SshRsaPublicKey(reader, password);
            }

            if (PathHelpers.EqualsIgnoreCase(algorithm, "ssh-dss"))
            {
                return new SshDsaPublicKey(reader, password);
            }

            if (algorithm.StartsWith("ecdsa-sha2-"))
            {
                return new SshEcdsaPublicKey(reader, password);
            }

            throw new CryptoWrapException(271, "Cannot open certificate store: unrecognized SSH public key algorithm.");
        }
        else
        {
            if (isPublicKey)
            {
                // PKCS#8 is used only when no DEK-Info header was parsed. A PRIVATE label that
                // does carry DEK-Info falls to the last branch, matches none of its labels and
                // ends in the final exception.
                if (DEK_Info == null && EncIV == null && (PathHelpers.EqualsIgnoreCase(label, "ENCRYPTED PRIVATE") || PathHelpers.EqualsIgnoreCase(label, "PRIVATE")))
                {
                    ret = DecodePkcs8Key(data, false, PathHelpers.EqualsIgnoreCase(label, "ENCRYPTED PRIVATE"), passphrase, password);
                }
                else if (PathHelpers.EqualsIgnoreCase(label, "OPENSSH PRIVATE"))
                {
                    ret = DecodeOpenSshKey(data, passphrase, password);
                }
                else
                {
                    // Traditional labels are decrypted first with the cipher and IV from DEK-Info;
                    // both are null when the block had no such header.
                    data = CryptoHelper.DecryptKey(data, passphrase, DEK_Info, EncIV, false);

                    if (PathHelpers.EqualsIgnoreCase(label, "RSA PRIVATE"))
                    {
                        ret = new RsaPrivateKey(data, password);
                    }
                    else if (PathHelpers.EqualsIgnoreCase(label, "DSA PRIVATE"))
                    {
                        ret = new DsaPrivateKey(data, password);
                    }
                    else if (PathHelpers.EqualsIgnoreCase(label, "EC PRIVATE"))
                    {
                        ret = new EcPrivateKey(data, password);
                    }
                }
            }
            else if (PathHelpers.EqualsIgnoreCase(label, "RSA PUBLIC"))
            {
                ret = new RsaPublicKey(data, password);
            }
            else if (PathHelpers.EqualsIgnoreCase(label, "DSA PUBLIC"))
            {
                ret = new DsaPublicKey(data, password);
            }
            else if (PathHelpers.EqualsIgnoreCase(label, "EC PUBLIC"))
            {
                ret = new EcPublicKey(data, password);
            }
            else if (PathHelpers.EqualsIgnoreCase(label, "PUBLIC"))
            {
                ret = DecodePublicKey(data, password);
            }
        }

        // Reached when no branch recognised the label or algorithm.
        if (ret == null)
        {
            throw new CryptoWrapException(271, "Cannot open certificate store: the private key format is unknown.");
        }

        return (IKeyPair)ret;
    }

    /// <summary>
    /// Fills key and iv from one 48-byte output. A kdf name other than bcrypt leaves both arrays
    /// untouched. Array.Copy throws if key is longer than 48 bytes or iv longer than 16.
    /// </summary>
    internal static void DeriveBcryptKey(string password, string kdfName, byte[] salt, int rounds, byte[] key, byte[] iv)
    {
        if (StringHelper.EqualsIgnoreCase(kdfName, "bcrypt"))
        {
            var output = new byte[48];
            var block = new byte[32];
            var temp = new byte[32];
            var remaining = 48;
            // Worked example: remaining 48 gives stride (48+31)/32 = 2 blocks and blockLength
            // (48+1)/2 = 24 bytes taken from each 32-byte block.
            var stride = (remaining + 32 - 1) / 32;
            var blockLength = (remaining + stride - 1) / stride;
            var total = remaining;
            var hashAlgorithm = CryptoApi.CreateHash("sha512");
            hashAlgorithm.Initialize();
            var passwordBytes = StringHelper.ToBytes(password);
            // The password is hashed once with SHA-512, and that hash is reused for every block
            // and round.
            hashAlgorithm.TransformFinalBlock(passwordBytes, 0, passwordBytes.Length);
            var passwordHash = CryptoApi.GetHash(hashAlgorithm);
            var countedSalt = new byte[salt.Length + 4];
            CollectionHelper.Copy(salt, 0, countedSalt, 0, salt.Length);
            for (var counter = 1; remaining > 0; counter++)
            {
                // The block counter, starting at 1, is appended to the salt as four big-endian
                // bytes before hashing.
                countedSalt[salt.Length] = (byte)((counter & 0xFF000000u) >> 24);
                countedSalt[salt.Length + 1] = (byte)((counter & 0xFF0000) >> 16);
                countedSalt[salt.Length + 2] = (byte)((counter & 0xFF00) >> 8);
                countedSalt[salt.Length + 3] = (byte)(counter & 0xFF);
                hashAlgorithm.Initialize();
                hashAlgorithm.TransformFinalBlock(countedSalt, 0, countedSalt.Length);
                var saltHash = CryptoApi.GetHash(hashAlgorithm);
                // The first BcryptHash output seeds both the block and temp. Each further round
                // hashes temp again and XORs the new output into the block, so rounds of 0 or 1
                // give a single hash.
                HmacHelper.BcryptHash(passwordHash, saltHash, block);
                Array.Copy(block, 0, temp, 0, temp.Length);
                for (var round = 1; round < rounds; round++)
                {
                    hashAlgorithm.Initialize();
                    hashAlgorithm.TransformFinalBlock(temp, 0, temp.Length);
                    saltHash = CryptoApi.GetHash(hashAlgorithm);
                    HmacHelper.BcryptHash(passwordHash, saltHash, temp);
                    for (var b = 0; b < 32; b++)
                    {
                        block[b] ^= temp[b];
                    }
                }

                // Block bytes are interleaved: byte j of block n goes to j*stride + n-1. With
                // stride 2, block 1 fills the even positions 0 to 46 and block 2 the odd positions
                // 1 to 47, so remaining goes 48, 24, 0 and the loop ends.
                var used = blockLength;
                blockLength = ((blockLength > remaining) ? remaining : blockLength);
                for (var j = 0; j < blockLength; j++)
                {
                    var index = j * stride + (counter - 1);
                    if (index >= total)
                    {
                        used = j;
                        break;
                    }

                    output[index] = block[j];
                }

                remaining -= used;
            }

            // The key comes from the start of the output and the iv from offset 32; with the 32-
            // and 16-byte arrays from DecodeOpenSshKey, this uses all 48 bytes.
            Array.Copy(output, 0, key, 0, key.Length);
            Array.Copy(output, 32, iv, 0, iv.Length);
        }
    }

    /// <summary>
    /// Reads an openssh-key-v1 blob, decrypting the private section with AES (CTR or CBC, by cipher
    /// name) when the KDF is bcrypt. Only the first key in the blob is read.
    /// </summary>
    private static IKeyPair DecodeOpenSshKey(byte[] data, string passphrase, string password)
    {
        IKeyPair result = null;
        
        try
        {
            // These defaults stand when the kdf is none: an empty salt and zero rounds, which
            // DeriveBcryptKey then ignores.
            byte[] salt = new byte[0];
            byte[] key = new byte[32];
            byte[] iv = new byte[16];
            int rounds = 0;
            var reader = new ByteWriter(data);
            var magic = reader.ReadCString();

            if (!PathHelpers.EqualsIgnoreCase(magic, "openssh-key-v1"))
            {
                throw new CryptoWrapException("Error decoding MAGIC.");
            }

            // Reads the cipher name; bcrypt output is used as AES key material below, in counter
            // mode for "-ctr" names and CBC otherwise.
            var cipherName = reader.ReadString();
            var kdfName = reader.ReadString();
        
            // For none, the empty kdf options string is read past. Otherwise the options length is
            // read and discarded, then the salt and round count are read.
            if (PathHelpers.EqualsIgnoreCase(kdfName, "none"))
            {
                reader.ReadString();
            }
            else
            {
                reader.ReadInt();
                salt = reader.ReadBytes();
                rounds = reader.ReadInt();
            }

            // In the openssh-key-v1 layout these are the key count and the length of the public
            // key blob; only the first key is parsed.
            reader.ReadInt();
            reader.ReadInt();
        
            // Called for every kdf; unless the kdf is bcrypt, it leaves key and iv untouched, and
            // they are then unused because decryption below is gated the same way.
            DeriveBcryptKey(passphrase, kdfName, salt, rounds, key, iv);
            var publicType = reader.ReadString();
            // The public key fields are read only to move past them to the private section; their
            // count depends on the type, and the private section repeats the values needed.
            if (PathHelpers.EqualsIgnoreCase(publicType, "ssh-rsa"))
            {
                reader.ReadBytes();
                reader.ReadBytes();
            }
            else if (PathHelpers.EqualsIgnoreCase(publicType, "ssh-dss"))
            {
                reader.ReadBytes();
                reader.ReadBytes();
                reader.ReadBytes();
                reader.ReadBytes();
            }
            else if (PathHelpers.EqualsIgnoreCase(publicType, "ecdsa-sha2-nistp256"))
            {
                reader.ReadString();
                reader.ReadBytes();
            }
            else if (PathHelpers.EqualsIgnoreCase(publicType, "ssh-ed25519"))
            {
                reader.ReadBytes();
            }

            // Length of the private section, which is encrypted when the kdf is bcrypt.
            var length = reader.ReadInt();
        
            if (StringHelper.EqualsIgnoreCase(kdfName, "bcrypt"))
            {
                SymmetricAlgorithm symmetricAlgorithm;

                try
                {
                    symmetricAlgorithm = CryptoApi.CreateSymmetric("aes");
                }
                catch (Exception ex)
                {
                    throw new CryptoWrapException(271, CryptoWrapException.GetMessage(ex));
                }

                // CBC with no padding. The CTR path reuses the same algorithm object, and
                // DecryptCtr switches it to ECB after the CBC decryptor has been created.
                CryptoApi.SetMode(symmetricAlgorithm, CipherMode.CBC);
                CryptoApi.SetPadding(symmetricAlgorithm, PaddingMode.None);
                var transform = symmetricAlgorithm.CreateDecryptor(key, iv);
                var decrypted = cipherName.EndsWith("-ctr", StringComparison.OrdinalIgnoreCase) ? DecryptCtr(symmetricAlgorithm, key, iv, reader.ReadRaw(length)) : transform.TransformFinalBlock(reader.ReadRaw(length), 0, length);
                // After the decrypted section is written back, the reads below take their fields
                // from it. With kdf none there is no rewrite, and the fields are read from the
                // original buffer.
                reader.Reset();
                reader.Write(decrypted, 0, decrypted.Length);
            }

            // The two check integers at the start of the private section are read past.
            reader.ReadInt();
            reader.ReadInt();
            var keyType = reader.ReadString();
            if (PathHelpers.EqualsIgnoreCase(keyType, "ssh-rsa"))
            {
                // The OpenSSH private RSA order is n, e, d, iqmp, p, q, which is why InverseQ is
                // read before P and Q.
                var rsaParameters = default(RSAParameters);
                rsaParameters.Modulus = reader.ReadBytes();
                rsaParameters.Exponent = reader.ReadBytes();
                rsaParameters.D = reader.ReadBytes();
                rsaParameters.InverseQ = reader.ReadBytes();
                rsaParameters.P = reader.ReadBytes();
                rsaParameters.Q = reader.ReadBytes();
                result = new RsaKey(rsaParameters, password);
            }
            else if (PathHelpers.EqualsIgnoreCase(keyType, "ssh-dss"))
            {
                var dsaParameters = default(DSAParameters);
                dsaParameters.P = reader.ReadBytes();
                dsaParameters.Q = reader.ReadBytes();
                dsaParameters.G = reader.ReadBytes();
                dsaParameters.Y = reader.ReadBytes();
                dsaParameters.X = reader.ReadBytes();
                result = new DsaKey(dsaParameters, password);
            }
            else if (PathHelpers.EqualsIgnoreCase(keyType, "ecdsa-sha2-nistp256"))
            {
                // The curve name is mapped to an OID, the public point is decoded on that curve,
                // and the private scalar is read as a positive big number.
                string curveOid = EcCurves.GetCurveOid(reader.ReadString());
                var publicPoint = EcCurves.DecodePoint(reader.ReadBytes(), curveOid);
                var privateValue = new BigNumber(1, reader.ReadBytes());
                result = new EcdsaSshKey(curveOid, publicPoint, privateValue, password);
            }
            else if (PathHelpers.EqualsIgnoreCase(keyType, "ssh-ed25519"))
            {
                reader.ReadBytes();
                reader.ReadBytes();
                reader.ReadBytes();
            }
        }
        catch (CryptoWrapException)
        {
            throw;
        }
        catch (CryptographicException ex)
        {
            throw new CryptoWrapException(271, "Failed to decode OpenSSH private key: " + CryptoWrapException.GetMessage(ex));
        }
        catch (Exception ex)
        {
            throw new CryptoWrapException(271, "Failed to decode OpenSSH private key: " + CryptoWrapException.GetMessage(ex));
        }
        return result;
    }
    
    /// <summary>
    /// Builds CTR mode from an ECB encryptor. Each 16-byte step encrypts the counter, XORs the
    /// result into the input, then increments the counter. The counter starts as a copy of iv, so
    /// the caller's iv array stays unchanged. Example: a 40-byte input uses three counter values,
    /// and only 8 bytes of the third keystream block.
    /// </summary>
    private static byte[] DecryptCtr(SymmetricAlgorithm algorithm, byte[] key, byte[] iv, byte[] input)
    {
        CryptoApi.SetMode(algorithm, CipherMode.ECB);
        var encryptor = algorithm.CreateEncryptor(key, iv);
        var counter = (byte[])iv.Clone();
        var stream = new byte[16];
        var output = new byte[input.Length];
        for (int i = 0; i < input.Length; i += 16)
        {
            encryptor.TransformBlock(counter, 0, 16, stream, 0);
            for (int j = 0; j < 16 && i + j < input.Length; j++)
            {
                output[i + j] = (byte)(input[i + j] ^ stream[j]);
            }

            SshTransportBase.IncrementCounter(counter);
        }

        return output;
    }

    /// <summary>
    /// Parses a PKCS#8 structure, decrypting it first when isEncrypted is set. LoadData's callers
    /// pass isBase64 false because DecodeKeyBytes has already decoded the data.
    /// </summary>
    private static IKeyPair DecodePkcs8Key(byte[] data, bool isBase64, bool isEncrypted, string passphrase, string password)
    {
        IKeyPair result = null;
        DerReader reader = null;
        
        try
        {
            if (isBase64)
            {
                data = CryptoHelper.DecodeBase64(data);
            }

            if (isEncrypted)
            {
                // The encrypted form holds the encryption parameters in its first child and the
                // ciphertext as that child's second element. The scheme, kdf and cipher
                // identifiers, the salt, the iteration count and the IV are all read from nested
                // children.
                reader = new DerReader(data);
                data = reader.Child(0).ChildBytes(1);
                var schemeOid = reader.Child(0).Child(0).GetOid();
                var kdfOid = reader.Child(0).Child(0).Child(1).Child(0).GetOid();
                var kdfParameters = reader.Child(0).Child(0).Child(1).Child(0).Child(1);
                var salt = kdfParameters.GetOctets();
                var iterations = kdfParameters.GetInt();
                var cipherParameters = reader.Child(0).Child(0).Child(1).Child(1);
                var cipher = cipherParameters.GetOid();
                var iv = cipherParameters.GetOctets();
                // Only the identifier pair named in the message is accepted, with the single
                // cipher identifier checked next. The cipher name is then replaced by the string
                // DecryptPkcs8 expects, and the PRF is fixed to HMAC-SHA1.
                if (!(kdfOid.Equals("1.2.840.113549.1.5.12") && schemeOid.Equals("1.2.840.113549.1.5.13")))
                {
                    throw new CryptoWrapException(271, "Failed to decode PKCS8 private key: we only support pkcs5PBKDF2 & pkcs5PBES2.");
                }

                if (!cipher.Equals("1.2.840.113549.3.7"))
                {
                    throw new CryptoWrapException(271, "Failed to decode PKCS8 private key: we only support DES-EDE3-CBC encryption schema.");
                }

                cipher = "DES-EDE3-CBC";
                data = CryptoHelper.DecryptPkcs8(data, passphrase, cipher, salt, false, "hmacsha1", iterations, iv);
            }

            // On the plaintext, the algorithm identifier follows the version field, so it is read
            // from the second child. The whole structure is handed to the key class that the
            // identifier selects.
            reader = new DerReader(data);
            reader.Read();
            var algorithmOid = reader.Child(1).GetOid();
            if (algorithmOid.Equals("1.2.840.113549.1.1.1"))
            {
                result = new RsaPrivateKey(data, password);
            }
            else if (algorithmOid.Equals("1.2.840.10040.4.1"))
            {
                result = new DsaPrivateKey(data, password);
            }
            else if (algorithmOid.Equals("1.2.840.10045.2.1"))
            {
                result = new EcPrivateKeyPkcs8(data, password);
            }
            else
            {
                throw new CryptoWrapException(271, "Cannot open certificate store: unknown algorithm OID: " + algorithmOid);
            }
        }
        catch (CryptoWrapException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw new CryptoWrapException(271, "Failed to decode PKCS8 private key: " + CryptoWrapException.GetMessage(ex));
        }
        
        return result;
    }

    /// <summary>
    /// A public key's algorithm identifier is its first child, unlike the private form. The whole
    /// DER goes to the key class that the identifier selects.
    /// </summary>
    private static IKeyPair DecodePublicKey(byte[] data, string password)
    {
        IKeyPair result = null;
        DerReader reader = null;

        try
        {
            reader = new DerReader(data);
            reader.Read();
            var algorithmOid = reader.Child(0).GetOid();
            if (algorithmOid.Equals("1.2.840.113549.1.1.1"))
            {
                result = new RsaPublicKey(data, password);
            }
            else if (algorithmOid.Equals("1.2.840.10040.4.1"))
            {
                result = new DsaPublicKey(data, password);
            }
            else if (algorithmOid.Equals("1.2.840.10045.2.1"))
            {
                result = new EcPublicKey(data, password);
            }
            else
            {
                throw new CryptoWrapException(271, "Cannot open certificate store: unknown algorithm OID: " + algorithmOid);
            }
        }
        catch (CryptoWrapException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw new CryptoWrapException(271, "Failed to decode public key: " + CryptoWrapException.GetMessage(ex));
        }
        
        return result;
    }

    /// <summary>
    /// Passes an empty alias. When name or thumbprint is empty, the search takes the alias path,
    /// where the empty alias is a substring of every name, so the first entry is chosen unless the
    /// data bytes match another.
    /// </summary>
    public virtual CertificateResult FindCertificate(string name, string thumbprint)
    {
        CertificateResult result = SearchEntries(name, thumbprint, "", null);
        return result;
    }

    /// <summary>
    /// Name and thumbprint are empty here, so matching is by alias and encoded bytes only.
    /// </summary>
    public virtual CertificateResult FindCertificateByData(string alias, byte[] data)
    {
        CertificateResult result = SearchEntries("", "", alias, data);
        return result;
    }

    /// <summary>
    /// Picks at most one entry, then builds the result either from PublicKeyBytes (key input) or
    /// from the chosen certificate.
    /// </summary>
    protected internal virtual CertificateResult SearchEntries(string name, string thumbprint, string alias, byte[] data)
    {
        StoreEntry found = null;
        
        for (int i = 0; i < Entries.Size(); i++)
        {
            var candidate = (StoreEntry)Entries.GetAt(i);

            // With both name and thumbprint given, an entry must match GetSubjectName exactly and
            // GetThumbprint ignoring case. There is no break, so the last matching entry wins.
            if (name.Length > 0 && thumbprint.Length > 0)
            {
                var subjectName = GetSubjectName(candidate.Certificate);
                var candidateThumbprint = GetThumbprint(candidate.Certificate);

                if (subjectName.Equals(name) && candidateThumbprint.ToUpper().Equals(thumbprint.ToUpper()))
                {
                    found = candidate;
                }
            }
            else
            {
                var commonName = GetCommonName(candidate.Certificate);
                // A "*" alias takes the first entry and stops.
                if (alias.Equals("*"))
                {
                    found = candidate;
                    break;
                }

                // A case-insensitive match, either direct or after NormalizeName on both sides,
                // wins and ends the loop.
                if (StringHelper.EqualsIgnoreCase(commonName, alias) || StringHelper.EqualsIgnoreCase(CryptoHelper.NormalizeName(commonName), CryptoHelper.NormalizeName(alias)))
                {
                    found = candidate;
                    break;
                }

                // A substring match is kept only while nothing has been found, so the first one
                // stays unless a later entry matches exactly or by bytes. Example: entries "alpha"
                // then "alphabet" with alias "alp" choose "alpha".
                if (found == null && (commonName.ToLower().IndexOf(alias.ToLower()) > -1 || CryptoHelper.NormalizeName(commonName).ToLower().IndexOf(CryptoHelper.NormalizeName(alias.ToLower())) > -1))
                {
                    found = candidate;
                }

                // A byte-for-byte match with data replaces any earlier choice, and the loop goes
                // on.
                if (StringHelper.BytesEqual(data, GetCertificateBytes(candidate.Certificate)))
                {
                    found = candidate;
                }
            }
        }
        
        var result = new CertificateResult();
        // Key input takes precedence: the chosen entry is ignored, and the result describes the
        // public key.
        if (PublicKeyBytes != null && PublicKeyBytes.Length > 0)
        {
            result.SetEncoded(PublicKeyBytes);
            if (Key.GetAlgorithm() == 1)
            {
                result.SetKeyAlgorithm("RSA_RSA");
            }
            else if (Key.GetAlgorithm() == 2)
            {
                result.SetKeyAlgorithm("X957_DSA");
            }

            var keyData = CryptoConstants.EmptyBytes;
            // PublicKeyBytes holds either a whole PEM block (PEM input) or bare base64 (SSH2
            // input), so it is decoded the matching way before hashing; the hashes cover the
            // decoded key bytes.
            var pemMatch = CryptoHelper.PemPattern.Match(StringHelper.ToAsciiString(PublicKeyBytes));
        
            if (!pemMatch.Success())
            {
                keyData = CryptoHelper.DecodeBase64(PublicKeyBytes);
            }
            else
            {
                keyData = CryptoHelper.DecodePem(PublicKeyBytes);
            }

            result.SetMd5(CryptoHelper.ComputeHash("MD5", keyData));
            result.SetSha1(CryptoHelper.ComputeHash("SHA1", keyData));
            result.SetSha256(CryptoHelper.ComputeHash("SHA256", keyData));

            if (Key != null)
            {
                result.SetKeySize(Key.GetKeySize());
            }
        }
        else
        {
            // The certificate report takes the issuer from GetSubjectName, the key algorithm name
            // from GetIssuerName, the key size from GetVersion and the serial hex from
            // GetThumbprint.
            if (found != null)
            {
                Alias = GetCommonName(found.Certificate);
                var certificateBytes = GetCertificateBytes(found.Certificate);
                result.SetEncoded(certificateBytes);
                result.SetNotBefore(GetNotBefore(found.Certificate));
                result.SetNotAfter(this.GetNotAfter(found.Certificate));
                result.SetExtensions(this.GetExtensions(found.Certificate));
                result.SetIssuer(this.GetSubjectName(found.Certificate));
                result.SetAlias(found.Alias);
                result.SetKeyAlgorithm(this.GetIssuerName(found.Certificate));
                result.SetKeySize(GetVersion(found.Certificate));
                result.SetSerialNumber(GetThumbprint(found.Certificate));
                result.SetSignatureAlgorithm(this.GetSignatureAlgorithmName(found.Certificate));
                result.SetSubject(Alias);
                result.SetMd5(CryptoHelper.ComputeHash("MD5", certificateBytes));
                result.SetSha1(CryptoHelper.ComputeHash("SHA1", certificateBytes));
                result.SetSha256(CryptoHelper.ComputeHash("SHA256", certificateBytes));
                result.SetVersion(this.GetCertificateVersion(found.Certificate));
                result.SetUsage(found.Usage);
                result.SetHasPrivateKey(found.IsKeyEntry);
            }
            else if (Key == null)
            {
                throw new CryptoWrapException(272, "Cannot find specified certificate.");
            }
        }
        
        CachedData = result.GetEncoded();
        
        return result;
    }

    public virtual void Remove(string alias)
    {
        throw new CryptoWrapException(702, "Not implemented.");
    }

    protected internal byte[] GetCertificateBytes(Certificate certificate)
    {
        byte[] result = StringHelper.CloneBytes(certificate.GetEncoded());
        return result;
    }

    protected internal string GetNotBefore(Certificate certificate)
    {
        // The stored time value is converted using its recorded kind, then formatted as day,
        // abbreviated month, year and 24-hour time.
        var dateTime = CryptoHelper.ToDateTime(certificate.Structure.TbsCertificate.Validity.NotBefore.Value, certificate.Structure.TbsCertificate.Validity.NotBefore.Kind);
        string result = DateFormatter.Format(dateTime, "dd-MMM-yyyy HH:mm:ss");
        return result;
    }

    protected internal string GetNotAfter(Certificate certificate)
    {
        var dateTime = CryptoHelper.ToDateTime(certificate.Structure.TbsCertificate.Validity.NotAfter.Value, certificate.Structure.TbsCertificate.Validity.NotAfter.Kind);
        string result = DateFormatter.Format(dateTime, "dd-MMM-yyyy HH:mm:ss");
        return result;
    }

    /// <summary>
    /// Returns an empty list when the certificate has no extensions field.
    /// </summary>
    protected internal ObjectList2 GetExtensions(Certificate certificate)
    {
        ObjectList2 result;
        if (certificate.Structure.TbsCertificate.Extensions.IsPresent)
        {
            CertificateExtension extension = new CertificateExtension();
            extension.Load(certificate.Structure.TbsCertificate.Extensions.Data);
            result = CryptoHelper.ReadExtensions(extension);
        }
        else
        {
            result = new ObjectList2();
        }

        return result;
    }

    /// <summary>
    /// Formats the certificate's issuer name. BuildChain compares it with subject names to find
    /// issuers and to stop at a self-issued certificate.
    /// </summary>
    protected internal string GetSubjectName(Certificate certificate)
    {
        string result = CryptoHelper.FormatName(certificate.Structure.TbsCertificate.Issuer.Name);
        return result;
    }

    /// <summary>
    /// Returns the public key algorithm OID from the subject public key info.
    /// </summary>
    protected internal static string GetSerialNumber(Certificate certificate)
    {
        string result = CryptoHelper.GetKeyAlgorithmOid(certificate.Structure.TbsCertificate.SubjectPublicKeyInfo);
        return result;
    }

    /// <summary>
    /// Returns the public key algorithm name; ExportCertificate compares it with the names that
    /// select a PEM label.
    /// </summary>
    protected internal string GetIssuerName(Certificate certificate)
    {
        string result = CryptoHelper.GetKeyAlgorithmName(certificate.Structure.TbsCertificate.SubjectPublicKeyInfo);
        return result;
    }

    /// <summary>
    /// Returns the public key size taken from the subject public key info.
    /// </summary>
    protected internal int GetVersion(Certificate certificate)
    {
        int result = CryptoHelper.GetKeySize(certificate.Structure.TbsCertificate.SubjectPublicKeyInfo);
        return result;
    }

    /// <summary>
    /// Serial number as uppercase hex, left-padded with zeros to two digits per serial byte.
    /// Example: serial bytes 00 0A give "A" from the big number, padded to "000A".
    /// </summary>
    protected internal string GetThumbprint(Certificate certificate)
    {
        byte[] serial = certificate.Structure.TbsCertificate.SerialNumber.Value;
        string text = new BigNumber(1, serial).ToRadixString(16).ToUpper();
        for (int i = text.Length; i < serial.Length * 2; i++)
        {
            text = "0" + text;
        }

        string result = text;
        return result;
    }

    protected internal string GetSignatureAlgorithmName(Certificate certificate)
    {
        string result = CryptoHelper.GetAlgorithmName(certificate.Structure.SignatureAlgorithm.Algorithm.Id);
        return result;
    }

    /// <summary>
    /// Formats the subject name; it serves as the alias of every entry and is the name that all
    /// alias matching compares against.
    /// </summary>
    protected internal static string GetCommonName(Certificate certificate)
    {
        string result = CryptoHelper.FormatName(certificate.Structure.TbsCertificate.Subject.Name);
        return result;
    }

    /// <summary>
    /// X.509 stores the version number minus one, so 0 becomes V1; any other value gives an empty
    /// string.
    /// </summary>
    protected internal string GetCertificateVersion(Certificate certificate)
    {
        var version = certificate.Structure.TbsCertificate.Version.Value;
        
        string result = ((VersionNumber)version).Number switch
        {
            0 => "V1",
            1 => "V2",
            2 => "V3",
            _ => "",
        };

        return result;
    }

    /// <summary>
    /// Returns the loaded key's private part, or null when no key is loaded; alias and password are
    /// not consulted.
    /// </summary>
    public virtual IPublicKey GetPublicKey(string alias, string password)
    {
        IPublicKey result;
        if (Key != null)
        {
            result = Key.GetPrivateKey();
        }
        else
        {
            result = null;
        }

        return result;
    }

    public virtual ICertificateContext GetCertificateContext(string alias, byte[] data)
    {
        StoreEntry found = null;
        
        // A loaded key takes precedence: its public part is returned whatever the alias or data.
        if (Key != null)
        {
            return Key.GetPublicKey();
        }

        for (int i = 0; i < Entries.Size(); i++)
        {
            var candidate = (StoreEntry)Entries.GetAt(i);

            // Unlike SearchEntries, "*" does not stop the loop, so it selects the last entry; the
            // name match is exact and case-sensitive.
            if (alias.Equals("*"))
            {
                found = candidate;
            }
            else if (GetCommonName(candidate.Certificate).Equals(alias))
            {
                found = candidate;
            }
            else if (found == null && GetCommonName(candidate.Certificate).IndexOf(alias) > -1)
            {
                found = candidate;
            }

            // A byte-for-byte match with data overrides any name match.
            if (StringHelper.BytesEqual(data, GetCertificateBytes(candidate.Certificate)))
            {
                found = candidate;
            }
        }

        // found is null when no entry matched, and the result is then null.
        ICertificateContext result = CreateCertificateContext(found?.Certificate);
        return result;
    }

    protected internal ICertificateContext CreateCertificateContext(Certificate certificate)
    {
        ICertificateContext result;
        if (certificate != null)
        {
            result = CryptoHelper.CreatePublicKeyContext(certificate.Structure.TbsCertificate.SubjectPublicKeyInfo);
        }
        else
        {
            result = null;
        }

        return result;
    }

    /// <summary>
    /// Uses the same entry matching as GetCertificateContext, then exports that certificate's
    /// public key as PEM text.
    /// </summary>
    public virtual string ExportCertificate(string alias, byte[] data)
    {
        StoreEntry found = null;

        for (int i = 0; i < Entries.Size(); i++)
        {
            var candidate = (StoreEntry)Entries.GetAt(i);

            if (alias.Equals("*"))
            {
                found = candidate;
            }
            else if (GetCommonName(candidate.Certificate).Equals(alias))
            {
                found = candidate;
            }
            else if (found == null && GetCommonName(candidate.Certificate).IndexOf(alias) > -1)
            {
                found = candidate;
            }

            if (StringHelper.BytesEqual(data, GetCertificateBytes(candidate.Certificate)))
            {
                found = candidate;
            }
        }

        byte[] encoded = CryptoConstants.EmptyBytes;
        ICertificateContext context = null;
        string value = "";
        
        // A matched certificate takes precedence over Key; for Key, algorithms 1, 2 and 3 map to
        // the same names the certificate path may return.
        if (found != null && found.Certificate != null)
        {
            context = CreateCertificateContext(found.Certificate);
            value = GetIssuerName(found.Certificate);
        }
        else if (Key != null)
        {
            context = Key.GetPublicKey();
            if (Key.GetAlgorithm() == 1)
            {
                value = "RSA_RSA";
            }
            else if (Key.GetAlgorithm() == 2)
            {
                value = "X957_DSA";
            }
            else if (Key.GetAlgorithm() == 3)
            {
                value = "IdEcPublicKey";
            }
        }

        if (context != null)
        {
            encoded = context.GetEncoded();
        }

        // Only these three names get a PEM label; any other name, or none, leaves the DER bytes as
        // they are, and an empty array stays empty.
        if (value.Equals("RSA_RSA"))
        {
            encoded = StringHelper.ToPem(encoded, "RSA PUBLIC KEY");
        }
        else if (value.Equals("X957_DSA"))
        {
            encoded = StringHelper.ToPem(encoded, "DSA PUBLIC KEY");
        }
        else if (value.Equals("IdEcPublicKey"))
        {
            encoded = StringHelper.ToPem(encoded, "EC PUBLIC KEY");
        }

        string result = StringHelper.ToText(encoded);
        return result;
    }

    /// <summary>
    /// Returns the key's private part as PEM text, or null when no key is loaded; alias and
    /// password are not consulted.
    /// </summary>
    public virtual string ExportPrivateKey(string alias, string password)
    {
        try
        {
            if (Key == null)
            {
                return null;
            }

            IPublicKey privateKey = Key.GetPrivateKey();
            byte[] ret = CryptoConstants.EmptyBytes;
            if (privateKey != null)
            {
                ret = privateKey.GetEncoded();
            }
            
            // GetKeyAlgorithm returns the key's own algorithm here because Key is non-null; a
            // value other than 1, 2 or 3 leaves the bytes without a PEM label.
            int algorithm = GetKeyAlgorithm();
            switch (algorithm)
            {
                case 1:
                    ret = StringHelper.ToPem(ret, "RSA PRIVATE KEY");
                    break;
                case 2:
                    ret = StringHelper.ToPem(ret, "DSA PRIVATE KEY");
                    break;
                case 3:
                    ret = StringHelper.ToPem(ret, "EC PRIVATE KEY");
                    break;
            }
            
            return StringHelper.ToText(ret);
        }
        catch (Exception)
        {
        }
        
        // Reached only after an exception, which is swallowed so that the caller gets null.
        return null;
    }

    public virtual bool HasPrivateKey(string alias)
    {
        try
        {
            if (Key == null)
            {
                return false;
            }

            // Any exception from the key is swallowed, and false is returned.
            return !(Key.GetPrivateKey() == null);
        }
        catch (Exception)
        {
        }

        return false;
    }

    public virtual string GetPassphrase(string alias)
    {
        string result = "";
        return result;
    }

    /// <summary>
    /// Without a key, -1 means certificates are loaded and 0 means the store is empty; otherwise
    /// the key's own algorithm number is returned.
    /// </summary>
    public virtual int GetKeyAlgorithm()
    {
        int result;
        if (Key == null)
        {
            if (Entries.Size() > 0)
            {
                result = -1;
            }
            else
            {
                result = 0;
            }
        }
        else
        {
            result = Key.GetAlgorithm();
        }
        
        return result;
    }

    /// <summary>
    /// Starts from the last entry whose alias equals the argument exactly, or from the first entry
    /// if none does; an empty store gives an empty array.
    /// </summary>
    public virtual PemCertificate[] GetCertificateChain(string alias)
    {
        var chain = new ObjectList2();
        Certificate certificate = null;

        for (int i = 0; i < Entries.Size(); i++)
        {
            var entry = (StoreEntry)Entries.GetAt(i);

            if (entry.Alias.Equals(alias))
            {
                certificate = entry.Certificate;
            }
        }

        if (certificate == null && Entries.Size() > 0)
        {
            certificate = ((StoreEntry)Entries.GetAt(0)).Certificate;
        }

        if (certificate != null)
        {
            // The starting certificate comes first; BuildChain then appends issuers in order up
            // the chain.
            chain.Add(new PemCertificate(StringHelper.ToPem(GetCertificateBytes(certificate), "CERTIFICATE")));
            BuildChain(certificate, chain);
        }

        PemCertificate[] result = (PemCertificate[])chain.ToArray(typeof(PemCertificate));
        return result;
    }

    /// <summary>
    /// Appends this certificate's issuer chain from Entries by recursion. It returns when the
    /// certificate is self-issued or when no entry's signature verifies.
    /// </summary>
    private void BuildChain(Certificate certificate, ObjectList2 chain)
    {
        string commonName = GetCommonName(certificate);
        string subjectName = GetSubjectName(certificate);
        // A certificate whose subject equals its issuer is self-issued, so the chain ends there.
        if (commonName.Equals(subjectName))
        {
            return;
        }

        for (int i = 0; i < Entries.Size(); i++)
        {
            var entry = (StoreEntry)Entries.GetAt(i);
            string candidateName = GetCommonName(entry.Certificate);
            // Only entries whose subject equals this certificate's issuer are tried, and an entry
            // is accepted only if it verifies this certificate's signature.
            if (!subjectName.Equals(candidateName))
            {
                continue;
            }

            PemCertificate issuer = new PemCertificate(StringHelper.ToPem(GetCertificateBytes(entry.Certificate), "CERTIFICATE"));

            try
            {
                // The first verified issuer is appended and climbed from. A CryptographicException
                // during verification moves on to the next candidate.
                if (CryptoHelper.VerifySignature(certificate.Structure, issuer))
                {
                    chain.Add(issuer);
                    BuildChain(entry.Certificate, chain);
                    return;
                }
            }
            catch (CryptographicException)
            {
            }
        }
    }

    public virtual void ExportAllCertificates(ICertificateVisitor visitor)
    {
        for (int i = 0; i < Entries.Size(); i++)
        {
            Certificate certificate = ((StoreEntry)Entries.GetAt(i)).Certificate;
            // Each entry is passed as PEM text with its subject, its issuer (from GetSubjectName)
            // and its serial hex.
            visitor.Visit(StringHelper.ToPem(GetCertificateBytes(certificate), "CERTIFICATE"), GetCommonName(certificate), GetSubjectName(certificate), GetThumbprint(certificate), false);
        }
    }

    public virtual void AddCertificate(string alias, int format, int flags, int usage, PemCertificate certificate, CertificateResult details, ObjectList2 extensions, string password, int keySize, string algorithm)
    {
        throw new CryptoWrapException(702, "Functionality not available");
    }

    public virtual byte[] ExportPrivateKeyBytes(string alias)
    {
        throw new CryptoWrapException(702, "Functionality not available");
    }

    public virtual void SetDisplayName(string alias, string name, string password, int flags)
    {
        throw new CryptoWrapException(702, "Functionality not available");
    }

    public virtual void ImportPrivateKey(byte[] data, string alias, string password, int flags)
    {
        throw new CryptoWrapException(702, "Functionality not available");
    }

    public virtual void AddCertificateWithKey(string alias, int format, int flags, int usage, PemCertificate certificate, CertificateResult details, ObjectList2 extensions, string password, int keySize, string algorithm)
    {
        throw new CryptoWrapException(702, "Functionality not available");
    }

    public virtual string SignData(byte[] data, long offset, int length, int flags, string algorithm)
    {
        throw new CryptoWrapException(702, "Functionality not available");
    }

    public virtual nint GetNativeHandle()
    {
        throw new CryptoWrapException(702, "Functionality not available");
    }

    public virtual void SetNativeHandle(nint handle)
    {
        throw new CryptoWrapException(702, "Functionality not available");
    }    
}
