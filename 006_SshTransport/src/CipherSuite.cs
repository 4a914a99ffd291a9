/*
 * Models and describes cipher suites for a TLS-style record layer. A static table turns numeric
 * suite codes into display text. Static CipherSuite instances register themselves at type load,
 * into a map keyed by code and into a list used for name lookup and filtering. FilterSuites builds
 * a list of codes from a name pattern and version limits, SelectBestSuite picks the first
 * acceptable code from a peer's list, and FindSuite hands out an initialized copy. That copy is
 * keyed through SetKeyAndIv and SetMacKey before Encrypt, Decrypt and ComputeMac use its cipher
 * and hash engine, and static helpers compute keyed hashes and an iterated expansion over
 * length-prefixed input.
 */
using System;
using System.Security.Cryptography;

namespace SshTransport
{
      /// <summary>
      /// Each instance holds one suite's fixed parameters (code, key exchange code, hash code,
      /// cipher name, key size and version values) plus per-connection cryptographic state that
      /// Initialize creates. The registered static instances are shared objects, so per-connection
      /// work should use copies from FindSuite or Clone, which get their own cipher, transforms and
      /// hash engine.
      /// </summary>
      sealed class CipherSuite
    {
        /// <summary>
        /// Maps a suite code to its CipherSuite and is filled by the registering constructor. It
        /// must stay declared above the static instances below. C# runs static field initializers
        /// in textual order, so an instance created before this field is assigned would find a null
        /// map in its constructor.
        /// </summary>
        private static NameMap suitesByCode = new NameMap();
        /// <summary>
        /// Ordered list of registered instances whose code has no bits set in 0xff0000. Its order
        /// is the declaration order of the static instances, which FilterSuites keeps when the
        /// pattern contains "*", and FindByName scans it front to back.
        /// </summary>
        private static ObjectList2 registeredSuites = new ObjectList2();
        /// <summary>
        /// Display names by code, built once by BuildNameTable. This table is separate from
        /// suitesByCode and lists far more codes than there are instances, so a code can have a
        /// name here without any CipherSuite behind it.
        /// </summary>
        private static NameMap suiteNames = BuildNameTable();
        /// <summary>
        /// Retrieves the name of the TLS cipher suite indicated by the provided suite identifier. For an
        /// identifier that is not in the table, "Unknown (identifier)" is returned.
        /// </summary>
        /// <param name="d">The cipher suite identifier</param>
        /// <returns>A descriptive string identifying the cipher suite</returns>
        internal static System.String DescribeCode(System.Int32 d)
        {
            // The table is keyed by the raw int code, so callers pass the numeric value, e.g. 47
            // for the entry labelled 0x002f.
            System.String m = (System.String) CollectionHelper.A(suiteNames, d);
            System.String r;
            System.Boolean v = !StringHelper.KP(m);
            if (!v)
            {
                // The fallback prints the code in decimal. So 71, which has no entry between 70
                // and 96, would read "Unknown (71)" and not a hex form like the table labels.
                m = new System.Text.StringBuilder().Append("Unknown (").Append(d).Append(")").ToString();
            }

            r = m;
            return r;
        }
        /// <summary>
        /// Each key is the decimal form of the hex value printed in its label, e.g. 49195 is
        /// 0xc02b. DescribeCode returns the label text as stored, so a new entry needs its key and
        /// the hex in its label to agree.
        /// </summary>
        internal static NameMap BuildNameTable()
        {
            NameMap d = new NameMap();
            CollectionHelper.w(d, 1, "TLS_RSA_WITH_NULL_MD5 (0x0001)");
            CollectionHelper.w(d, 2, "TLS_RSA_WITH_NULL_SHA (0x0002)");
            CollectionHelper.w(d, 3, "TLS_RSA_EXPORT_WITH_RC4_40_MD5 (0x0003)");
            CollectionHelper.w(d, 4, "TLS_RSA_WITH_RC4_128_MD5 (0x0004)");
            CollectionHelper.w(d, 5, "TLS_RSA_WITH_RC4_128_SHA (0x0005)");
            CollectionHelper.w(d, 6, "TLS_RSA_EXPORT_WITH_RC2_CBC_40_MD5 (0x0006)");
            CollectionHelper.w(d, 7, "TLS_RSA_WITH_IDEA_CBC_SHA (0x0007)");
            CollectionHelper.w(d, 8, "TLS_RSA_EXPORT_WITH_DES40_CBC_SHA (0x0008)");
            CollectionHelper.w(d, 9, "TLS_RSA_WITH_DES_CBC_SHA (0x0009)");
            CollectionHelper.w(d, 10, "TLS_RSA_WITH_3DES_EDE_CBC_SHA (0x000a)");
            CollectionHelper.w(d, 11, "TLS_DH_DSS_EXPORT_WITH_DES40_CBC_SHA (0x000b)");
            CollectionHelper.w(d, 12, "TLS_DH_DSS_WITH_DES_CBC_SHA (0x000c)");
            CollectionHelper.w(d, 13, "TLS_DH_DSS_WITH_3DES_EDE_CBC_SHA (0x000d)");
            CollectionHelper.w(d, 14, "TLS_DH_RSA_EXPORT_WITH_DES40_CBC_SHA (0x000e)");
            CollectionHelper.w(d, 15, "TLS_DH_RSA_WITH_DES_CBC_SHA (0x000f)");
            CollectionHelper.w(d, 16, "TLS_DH_RSA_WITH_3DES_EDE_CBC_SHA (0x0010)");
            CollectionHelper.w(d, 17, "TLS_DHE_DSS_EXPORT_WITH_DES40_CBC_SHA (0x0011)");
            CollectionHelper.w(d, 18, "TLS_DHE_DSS_WITH_DES_CBC_SHA (0x0012)");
            CollectionHelper.w(d, 19, "TLS_DHE_DSS_WITH_3DES_EDE_CBC_SHA (0x0013)");
            CollectionHelper.w(d, 20, "TLS_DHE_RSA_EXPORT_WITH_DES40_CBC_SHA (0x0014)");
            CollectionHelper.w(d, 21, "TLS_DHE_RSA_WITH_DES_CBC_SHA (0x0015)");
            CollectionHelper.w(d, 22, "TLS_DHE_RSA_WITH_3DES_EDE_CBC_SHA (0x0016)");
            CollectionHelper.w(d, 23, "TLS_DH_anon_EXPORT_WITH_RC4_40_MD5 (0x0017)");
            CollectionHelper.w(d, 24, "TLS_DH_anon_WITH_RC4_128_MD5 (0x0018)");
            CollectionHelper.w(d, 25, "TLS_DH_anon_EXPORT_WITH_DES40_CBC_SHA (0x0019)");
            CollectionHelper.w(d, 26, "TLS_DH_anon_WITH_DES_CBC_SHA (0x001a)");
            CollectionHelper.w(d, 27, "TLS_DH_anon_WITH_3DES_EDE_CBC_SHA (0x001b)");
            CollectionHelper.w(d, 28, "SSL_FORTEZZA_KEA_WITH_NULL_SHA (0x001c)");
            CollectionHelper.w(d, 29, "SSL_FORTEZZA_KEA_WITH_FORTEZZA_CBC_SHA (0x001d)");
            CollectionHelper.w(d, 30, "TLS_KRB5_WITH_DES_CBC_SHA (0x001e)");
            CollectionHelper.w(d, 31, "TLS_KRB5_WITH_3DES_EDE_CBC_SHA (0x001f)");
            CollectionHelper.w(d, 32, "TLS_KRB5_WITH_RC4_128_SHA (0x0020)");
            CollectionHelper.w(d, 33, "TLS_KRB5_WITH_IDEA_CBC_SHA (0x0021)");
            CollectionHelper.w(d, 34, "TLS_KRB5_WITH_DES_CBC_MD5 (0x0022)");
            CollectionHelper.w(d, 35, "TLS_KRB5_WITH_3DES_EDE_CBC_MD5 (0x0023)");
            CollectionHelper.w(d, 36, "TLS_KRB5_WITH_RC4_128_MD5 (0x0024)");
            CollectionHelper.w(d, 37, "TLS_KRB5_WITH_IDEA_CBC_MD5 (0x0025)");
            CollectionHelper.w(d, 38, "TLS_KRB5_EXPORT_WITH_DES_CBC_40_SHA (0x0026)");
            CollectionHelper.w(d, 39, "TLS_KRB5_EXPORT_WITH_RC2_CBC_40_SHA (0x0027)");
            CollectionHelper.w(d, 40, "TLS_KRB5_EXPORT_WITH_RC4_40_SHA (0x0028)");
            CollectionHelper.w(d, 41, "TLS_KRB5_EXPORT_WITH_DES_CBC_40_MD5 (0x0029)");
            CollectionHelper.w(d, 42, "TLS_KRB5_EXPORT_WITH_RC2_CBC_40_MD5 (0x002a)");
            CollectionHelper.w(d, 43, "TLS_KRB5_EXPORT_WITH_RC4_40_MD5 (0x002b)");
            CollectionHelper.w(d, 44, "TLS_PSK_WITH_NULL_SHA (0x002c)");
            CollectionHelper.w(d, 45, "TLS_DHE_PSK_WITH_NULL_SHA (0x002d)");
            CollectionHelper.w(d, 46, "TLS_RSA_PSK_WITH_NULL_SHA (0x002e)");
            CollectionHelper.w(d, 47, "TLS_RSA_WITH_AES_128_CBC_SHA (0x002f)");
            CollectionHelper.w(d, 48, "TLS_DH_DSS_WITH_AES_128_CBC_SHA (0x0030)");
            CollectionHelper.w(d, 49, "TLS_DH_RSA_WITH_AES_128_CBC_SHA (0x0031)");
            CollectionHelper.w(d, 50, "TLS_DHE_DSS_WITH_AES_128_CBC_SHA (0x0032)");
            CollectionHelper.w(d, 51, "TLS_DHE_RSA_WITH_AES_128_CBC_SHA (0x0033)");
            CollectionHelper.w(d, 52, "TLS_DH_anon_WITH_AES_128_CBC_SHA (0x0034)");
            CollectionHelper.w(d, 53, "TLS_RSA_WITH_AES_256_CBC_SHA (0x0035)");
            CollectionHelper.w(d, 54, "TLS_DH_DSS_WITH_AES_256_CBC_SHA (0x0036)");
            CollectionHelper.w(d, 55, "TLS_DH_RSA_WITH_AES_256_CBC_SHA (0x0037)");
            CollectionHelper.w(d, 56, "TLS_DHE_DSS_WITH_AES_256_CBC_SHA (0x0038)");
            CollectionHelper.w(d, 57, "TLS_DHE_RSA_WITH_AES_256_CBC_SHA (0x0039)");
            CollectionHelper.w(d, 58, "TLS_DH_anon_WITH_AES_256_CBC_SHA (0x003a)");
            CollectionHelper.w(d, 59, "TLS_RSA_WITH_NULL_SHA256 (0x003b)");
            CollectionHelper.w(d, 60, "TLS_RSA_WITH_AES_128_CBC_SHA256 (0x003c)");
            CollectionHelper.w(d, 61, "TLS_RSA_WITH_AES_256_CBC_SHA256 (0x003d)");
            CollectionHelper.w(d, 62, "TLS_DH_DSS_WITH_AES_128_CBC_SHA256 (0x003e)");
            CollectionHelper.w(d, 63, "TLS_DH_RSA_WITH_AES_128_CBC_SHA256 (0x003f)");
            CollectionHelper.w(d, 64, "TLS_DHE_DSS_WITH_AES_128_CBC_SHA256 (0x0040)");
            CollectionHelper.w(d, 65, "TLS_RSA_WITH_CAMELLIA_128_CBC_SHA (0x0041)");
            CollectionHelper.w(d, 66, "TLS_DH_DSS_WITH_CAMELLIA_128_CBC_SHA (0x0042)");
            CollectionHelper.w(d, 67, "TLS_DH_RSA_WITH_CAMELLIA_128_CBC_SHA (0x0043)");
            CollectionHelper.w(d, 68, "TLS_DHE_DSS_WITH_CAMELLIA_128_CBC_SHA (0x0044)");
            CollectionHelper.w(d, 69, "TLS_DHE_RSA_WITH_CAMELLIA_128_CBC_SHA (0x0045)");
            CollectionHelper.w(d, 70, "TLS_DH_anon_WITH_CAMELLIA_128_CBC_SHA (0x0046)");
            // Codes jump here from 70 to 96, so codes 71 through 95 have no label and fall through
            // to the "Unknown" text.
            CollectionHelper.w(d, 96, "TLS_RSA_EXPORT1024_WITH_RC4_56_MD5 (0x0060)");
            CollectionHelper.w(d, 97, "TLS_RSA_EXPORT1024_WITH_RC2_CBC_56_MD5 (0x0061)");
            CollectionHelper.w(d, 98, "TLS_RSA_EXPORT1024_WITH_DES_CBC_SHA (0x0062)");
            CollectionHelper.w(d, 99, "TLS_DHE_DSS_EXPORT1024_WITH_DES_CBC_SHA (0x0063)");
            CollectionHelper.w(d, 100, "TLS_RSA_EXPORT1024_WITH_RC4_56_SHA (0x0064)");
            CollectionHelper.w(d, 101, "TLS_DHE_DSS_EXPORT1024_WITH_RC4_56_SHA (0x0065)");
            CollectionHelper.w(d, 102, "TLS_DHE_DSS_WITH_RC4_128_SHA (0x0066)");
            CollectionHelper.w(d, 103, "TLS_DHE_RSA_WITH_AES_128_CBC_SHA256 (0x0067)");
            CollectionHelper.w(d, 104, "TLS_DH_DSS_WITH_AES_256_CBC_SHA256 (0x0068)");
            CollectionHelper.w(d, 105, "TLS_DH_RSA_WITH_AES_256_CBC_SHA256 (0x0069)");
            CollectionHelper.w(d, 106, "TLS_DHE_DSS_WITH_AES_256_CBC_SHA256 (0x006a)");
            CollectionHelper.w(d, 107, "TLS_DHE_RSA_WITH_AES_256_CBC_SHA256 (0x006b)");
            CollectionHelper.w(d, 108, "TLS_DH_anon_WITH_AES_128_CBC_SHA256 (0x006c)");
            CollectionHelper.w(d, 109, "TLS_DH_anon_WITH_AES_256_CBC_SHA256 (0x006d)");
            CollectionHelper.w(d, 128, "TLS_GOSTR341094_WITH_28147_CNT_IMIT (0x0080)");
            CollectionHelper.w(d, 129, "TLS_GOSTR341001_WITH_28147_CNT_IMIT (0x0081)");
            CollectionHelper.w(d, 130, "TLS_GOSTR341094_WITH_NULL_GOSTR3411 (0x0082)");
            CollectionHelper.w(d, 131, "TLS_GOSTR341001_WITH_NULL_GOSTR3411 (0x0083)");
            CollectionHelper.w(d, 132, "TLS_RSA_WITH_CAMELLIA_256_CBC_SHA (0x0084)");
            CollectionHelper.w(d, 133, "TLS_DH_DSS_WITH_CAMELLIA_256_CBC_SHA (0x0085)");
            CollectionHelper.w(d, 134, "TLS_DH_RSA_WITH_CAMELLIA_256_CBC_SHA (0x0086)");
            CollectionHelper.w(d, 135, "TLS_DHE_DSS_WITH_CAMELLIA_256_CBC_SHA (0x0087)");
            CollectionHelper.w(d, 136, "TLS_DHE_RSA_WITH_CAMELLIA_256_CBC_SHA (0x0088)");
            CollectionHelper.w(d, 137, "TLS_DH_anon_WITH_CAMELLIA_256_CBC_SHA (0x0089)");
            CollectionHelper.w(d, 138, "TLS_PSK_WITH_RC4_128_SHA (0x008a)");
            CollectionHelper.w(d, 139, "TLS_PSK_WITH_3DES_EDE_CBC_SHA (0x008b)");
            CollectionHelper.w(d, 140, "TLS_PSK_WITH_AES_128_CBC_SHA (0x008c)");
            CollectionHelper.w(d, 141, "TLS_PSK_WITH_AES_256_CBC_SHA (0x008d)");
            CollectionHelper.w(d, 142, "TLS_DHE_PSK_WITH_RC4_128_SHA (0x008e)");
            CollectionHelper.w(d, 143, "TLS_DHE_PSK_WITH_3DES_EDE_CBC_SHA (0x008f)");
            CollectionHelper.w(d, 144, "TLS_DHE_PSK_WITH_AES_128_CBC_SHA (0x0090)");
            CollectionHelper.w(d, 145, "TLS_DHE_PSK_WITH_AES_256_CBC_SHA (0x0091)");
            CollectionHelper.w(d, 146, "TLS_RSA_PSK_WITH_RC4_128_SHA (0x0092)");
            CollectionHelper.w(d, 147, "TLS_RSA_PSK_WITH_3DES_EDE_CBC_SHA (0x0093)");
            CollectionHelper.w(d, 148, "TLS_RSA_PSK_WITH_AES_128_CBC_SHA (0x0094)");
            CollectionHelper.w(d, 149, "TLS_RSA_PSK_WITH_AES_256_CBC_SHA (0x0095)");
            CollectionHelper.w(d, 150, "TLS_RSA_WITH_SEED_CBC_SHA (0x0096)");
            CollectionHelper.w(d, 151, "TLS_DH_DSS_WITH_SEED_CBC_SHA (0x0097)");
            CollectionHelper.w(d, 152, "TLS_DH_RSA_WITH_SEED_CBC_SHA (0x0098)");
            CollectionHelper.w(d, 153, "TLS_DHE_DSS_WITH_SEED_CBC_SHA (0x0099)");
            CollectionHelper.w(d, 154, "TLS_DHE_RSA_WITH_SEED_CBC_SHA (0x009a)");
            CollectionHelper.w(d, 155, "TLS_DH_anon_WITH_SEED_CBC_SHA (0x009b)");
            CollectionHelper.w(d, 156, "TLS_RSA_WITH_AES_128_GCM_SHA256 (0x009c)");
            CollectionHelper.w(d, 157, "TLS_RSA_WITH_AES_256_GCM_SHA384 (0x009d)");
            CollectionHelper.w(d, 158, "TLS_DHE_RSA_WITH_AES_128_GCM_SHA256 (0x009e)");
            CollectionHelper.w(d, 159, "TLS_DHE_RSA_WITH_AES_256_GCM_SHA384 (0x009f)");
            CollectionHelper.w(d, 160, "TLS_DH_RSA_WITH_AES_128_GCM_SHA256 (0x00a0)");
            CollectionHelper.w(d, 161, "TLS_DH_RSA_WITH_AES_256_GCM_SHA384 (0x00a1)");
            CollectionHelper.w(d, 162, "TLS_DHE_DSS_WITH_AES_128_GCM_SHA256 (0x00a2)");
            CollectionHelper.w(d, 163, "TLS_DHE_DSS_WITH_AES_256_GCM_SHA384 (0x00a3)");
            CollectionHelper.w(d, 164, "TLS_DH_DSS_WITH_AES_128_GCM_SHA256 (0x00a4)");
            CollectionHelper.w(d, 165, "TLS_DH_DSS_WITH_AES_256_GCM_SHA384 (0x00a5)");
            CollectionHelper.w(d, 166, "TLS_DH_anon_WITH_AES_128_GCM_SHA256 (0x00a6)");
            CollectionHelper.w(d, 167, "TLS_DH_anon_WITH_AES_256_GCM_SHA384 (0x00a7)");
            CollectionHelper.w(d, 168, "TLS_PSK_WITH_AES_128_GCM_SHA256 (0x00a8)");
            CollectionHelper.w(d, 169, "TLS_PSK_WITH_AES_256_GCM_SHA384 (0x00a9)");
            CollectionHelper.w(d, 170, "TLS_DHE_PSK_WITH_AES_128_GCM_SHA256 (0x00aa)");
            CollectionHelper.w(d, 171, "TLS_DHE_PSK_WITH_AES_256_GCM_SHA384 (0x00ab)");
            CollectionHelper.w(d, 172, "TLS_RSA_PSK_WITH_AES_128_GCM_SHA256 (0x00ac)");
            CollectionHelper.w(d, 173, "TLS_RSA_PSK_WITH_AES_256_GCM_SHA384 (0x00ad)");
            CollectionHelper.w(d, 174, "TLS_PSK_WITH_AES_128_CBC_SHA256 (0x00ae)");
            CollectionHelper.w(d, 175, "TLS_PSK_WITH_AES_256_CBC_SHA384 (0x00af)");
            CollectionHelper.w(d, 176, "TLS_PSK_WITH_NULL_SHA256 (0x00b0)");
            CollectionHelper.w(d, 177, "TLS_PSK_WITH_NULL_SHA384 (0x00b1)");
            CollectionHelper.w(d, 178, "TLS_DHE_PSK_WITH_AES_128_CBC_SHA256 (0x00b2)");
            CollectionHelper.w(d, 179, "TLS_DHE_PSK_WITH_AES_256_CBC_SHA384 (0x00b3)");
            CollectionHelper.w(d, 180, "TLS_DHE_PSK_WITH_NULL_SHA256 (0x00b4)");
            CollectionHelper.w(d, 181, "TLS_DHE_PSK_WITH_NULL_SHA384 (0x00b5)");
            CollectionHelper.w(d, 182, "TLS_RSA_PSK_WITH_AES_128_CBC_SHA256 (0x00b6)");
            CollectionHelper.w(d, 183, "TLS_RSA_PSK_WITH_AES_256_CBC_SHA384 (0x00b7)");
            CollectionHelper.w(d, 184, "TLS_RSA_PSK_WITH_NULL_SHA256 (0x00b8)");
            CollectionHelper.w(d, 185, "TLS_RSA_PSK_WITH_NULL_SHA384 (0x00b9)");
            CollectionHelper.w(d, 186, "TLS_RSA_WITH_CAMELLIA_128_CBC_SHA256 (0x00ba)");
            CollectionHelper.w(d, 187, "TLS_DH_DSS_WITH_CAMELLIA_128_CBC_SHA256 (0x00bb)");
            CollectionHelper.w(d, 188, "TLS_DH_RSA_WITH_CAMELLIA_128_CBC_SHA256 (0x00bc)");
            CollectionHelper.w(d, 189, "TLS_DHE_DSS_WITH_CAMELLIA_128_CBC_SHA256 (0x00bd)");
            CollectionHelper.w(d, 190, "TLS_DHE_RSA_WITH_CAMELLIA_128_CBC_SHA256 (0x00be)");
            CollectionHelper.w(d, 191, "TLS_DH_anon_WITH_CAMELLIA_128_CBC_SHA256 (0x00bf)");
            CollectionHelper.w(d, 192, "TLS_RSA_WITH_CAMELLIA_256_CBC_SHA256 (0x00c0)");
            CollectionHelper.w(d, 193, "TLS_DH_DSS_WITH_CAMELLIA_256_CBC_SHA256 (0x00c1)");
            CollectionHelper.w(d, 194, "TLS_DH_RSA_WITH_CAMELLIA_256_CBC_SHA256 (0x00c2)");
            CollectionHelper.w(d, 195, "TLS_DHE_DSS_WITH_CAMELLIA_256_CBC_SHA256 (0x00c3)");
            CollectionHelper.w(d, 196, "TLS_DHE_RSA_WITH_CAMELLIA_256_CBC_SHA256 (0x00c4)");
            CollectionHelper.w(d, 197, "TLS_DH_anon_WITH_CAMELLIA_256_CBC_SHA256 (0x00c5)");
            // From here the keys are in the 0xc0xx range (49153 is 0xc001), and the labels keep
            // the same hex-suffix form.
            CollectionHelper.w(d, 49153, "TLS_ECDH_ECDSA_WITH_NULL_SHA (0xc001)");
            CollectionHelper.w(d, 49154, "TLS_ECDH_ECDSA_WITH_RC4_128_SHA (0xc002)");
            CollectionHelper.w(d, 49155, "TLS_ECDH_ECDSA_WITH_3DES_EDE_CBC_SHA (0xc003)");
            CollectionHelper.w(d, 49156, "TLS_ECDH_ECDSA_WITH_AES_128_CBC_SHA (0xc004)");
            CollectionHelper.w(d, 49157, "TLS_ECDH_ECDSA_WITH_AES_256_CBC_SHA (0xc005)");
            CollectionHelper.w(d, 49158, "TLS_ECDHE_ECDSA_WITH_NULL_SHA (0xc006)");
            CollectionHelper.w(d, 49159, "TLS_ECDHE_ECDSA_WITH_RC4_128_SHA (0xc007)");
            CollectionHelper.w(d, 49160, "TLS_ECDHE_ECDSA_WITH_3DES_EDE_CBC_SHA (0xc008)");
            CollectionHelper.w(d, 49161, "TLS_ECDHE_ECDSA_WITH_AES_128_CBC_SHA (0xc009)");
            CollectionHelper.w(d, 49162, "TLS_ECDHE_ECDSA_WITH_AES_256_CBC_SHA (0xc00a)");
            CollectionHelper.w(d, 49163, "TLS_ECDH_RSA_WITH_NULL_SHA (0xc00b)");
            CollectionHelper.w(d, 49164, "TLS_ECDH_RSA_WITH_RC4_128_SHA (0xc00c)");
            CollectionHelper.w(d, 49165, "TLS_ECDH_RSA_WITH_3DES_EDE_CBC_SHA (0xc00d)");
            CollectionHelper.w(d, 49166, "TLS_ECDH_RSA_WITH_AES_128_CBC_SHA (0xc00e)");
            CollectionHelper.w(d, 49167, "TLS_ECDH_RSA_WITH_AES_256_CBC_SHA (0xc00f)");
            CollectionHelper.w(d, 49168, "TLS_ECDHE_RSA_WITH_NULL_SHA (0xc010)");
            CollectionHelper.w(d, 49169, "TLS_ECDHE_RSA_WITH_RC4_128_SHA (0xc011)");
            CollectionHelper.w(d, 49170, "TLS_ECDHE_RSA_WITH_3DES_EDE_CBC_SHA (0xc012)");
            CollectionHelper.w(d, 49171, "TLS_ECDHE_RSA_WITH_AES_128_CBC_SHA (0xc013)");
            CollectionHelper.w(d, 49172, "TLS_ECDHE_RSA_WITH_AES_256_CBC_SHA (0xc014)");
            CollectionHelper.w(d, 49173, "TLS_ECDH_anon_WITH_NULL_SHA (0xc015)");
            CollectionHelper.w(d, 49174, "TLS_ECDH_anon_WITH_RC4_128_SHA (0xc016)");
            CollectionHelper.w(d, 49175, "TLS_ECDH_anon_WITH_3DES_EDE_CBC_SHA (0xc017)");
            CollectionHelper.w(d, 49176, "TLS_ECDH_anon_WITH_AES_128_CBC_SHA (0xc018)");
            CollectionHelper.w(d, 49177, "TLS_ECDH_anon_WITH_AES_256_CBC_SHA (0xc019)");
            CollectionHelper.w(d, 49178, "TLS_SRP_SHA_WITH_3DES_EDE_CBC_SHA (0xc01a)");
            CollectionHelper.w(d, 49179, "TLS_SRP_SHA_RSA_WITH_3DES_EDE_CBC_SHA (0xc01b)");
            CollectionHelper.w(d, 49180, "TLS_SRP_SHA_DSS_WITH_3DES_EDE_CBC_SHA (0xc01c)");
            CollectionHelper.w(d, 49181, "TLS_SRP_SHA_WITH_AES_128_CBC_SHA (0xc01d)");
            CollectionHelper.w(d, 49182, "TLS_SRP_SHA_RSA_WITH_AES_128_CBC_SHA (0xc01e)");
            CollectionHelper.w(d, 49183, "TLS_SRP_SHA_DSS_WITH_AES_128_CBC_SHA (0xc01f)");
            CollectionHelper.w(d, 49184, "TLS_SRP_SHA_WITH_AES_256_CBC_SHA (0xc020)");
            CollectionHelper.w(d, 49185, "TLS_SRP_SHA_RSA_WITH_AES_256_CBC_SHA (0xc021)");
            CollectionHelper.w(d, 49186, "TLS_SRP_SHA_DSS_WITH_AES_256_CBC_SHA (0xc022)");
            CollectionHelper.w(d, 49187, "TLS_ECDHE_ECDSA_WITH_AES_128_CBC_SHA256 (0xc023)");
            CollectionHelper.w(d, 49188, "TLS_ECDHE_ECDSA_WITH_AES_256_CBC_SHA384 (0xc024)");
            CollectionHelper.w(d, 49189, "TLS_ECDH_ECDSA_WITH_AES_128_CBC_SHA256 (0xc025)");
            CollectionHelper.w(d, 49190, "TLS_ECDH_ECDSA_WITH_AES_256_CBC_SHA384 (0xc026)");
            CollectionHelper.w(d, 49191, "TLS_ECDHE_RSA_WITH_AES_128_CBC_SHA256 (0xc027)");
            CollectionHelper.w(d, 49192, "TLS_ECDHE_RSA_WITH_AES_256_CBC_SHA384 (0xc028)");
            CollectionHelper.w(d, 49193, "TLS_ECDH_RSA_WITH_AES_128_CBC_SHA256 (0xc029)");
            CollectionHelper.w(d, 49194, "TLS_ECDH_RSA_WITH_AES_256_CBC_SHA384 (0xc02a)");
            CollectionHelper.w(d, 49195, "TLS_ECDHE_ECDSA_WITH_AES_128_GCM_SHA256 (0xc02b)");
            CollectionHelper.w(d, 49196, "TLS_ECDHE_ECDSA_WITH_AES_256_GCM_SHA384 (0xc02c)");
            CollectionHelper.w(d, 49197, "TLS_ECDH_ECDSA_WITH_AES_128_GCM_SHA256 (0xc02d)");
            CollectionHelper.w(d, 49198, "TLS_ECDH_ECDSA_WITH_AES_256_GCM_SHA384 (0xc02e)");
            CollectionHelper.w(d, 49199, "TLS_ECDHE_RSA_WITH_AES_128_GCM_SHA256 (0xc02f)");
            CollectionHelper.w(d, 49200, "TLS_ECDHE_RSA_WITH_AES_256_GCM_SHA384 (0xc030)");
            CollectionHelper.w(d, 49201, "TLS_ECDH_RSA_WITH_AES_128_GCM_SHA256 (0xc031)");
            CollectionHelper.w(d, 49202, "TLS_ECDH_RSA_WITH_AES_256_GCM_SHA384 (0xc032)");
            CollectionHelper.w(d, 49203, "TLS_ECDHE_PSK_WITH_RC4_128_SHA (0xc033)");
            CollectionHelper.w(d, 49204, "TLS_ECDHE_PSK_WITH_3DES_EDE_CBC_SHA (0xc034)");
            CollectionHelper.w(d, 49205, "TLS_ECDHE_PSK_WITH_AES_128_CBC_SHA (0xc035)");
            CollectionHelper.w(d, 49206, "TLS_ECDHE_PSK_WITH_AES_256_CBC_SHA (0xc036)");
            CollectionHelper.w(d, 49207, "TLS_ECDHE_PSK_WITH_AES_128_CBC_SHA256 (0xc037)");
            CollectionHelper.w(d, 49208, "TLS_ECDHE_PSK_WITH_AES_256_CBC_SHA384 (0xc038)");
            CollectionHelper.w(d, 49209, "TLS_ECDHE_PSK_WITH_NULL_SHA (0xc039)");
            CollectionHelper.w(d, 49210, "TLS_ECDHE_PSK_WITH_NULL_SHA256 (0xc03a)");
            CollectionHelper.w(d, 49211, "TLS_ECDHE_PSK_WITH_NULL_SHA384 (0xc03b)");
            CollectionHelper.w(d, 49212, "TLS_RSA_WITH_ARIA_128_CBC_SHA256 (0xc03c)");
            CollectionHelper.w(d, 49213, "TLS_RSA_WITH_ARIA_256_CBC_SHA384 (0xc03d)");
            CollectionHelper.w(d, 49214, "TLS_DH_DSS_WITH_ARIA_128_CBC_SHA256 (0xc03e)");
            CollectionHelper.w(d, 49215, "TLS_DH_DSS_WITH_ARIA_256_CBC_SHA384 (0xc03f)");
            CollectionHelper.w(d, 49216, "TLS_DH_RSA_WITH_ARIA_128_CBC_SHA256 (0xc040)");
            CollectionHelper.w(d, 49217, "TLS_DH_RSA_WITH_ARIA_256_CBC_SHA384 (0xc041)");
            CollectionHelper.w(d, 49218, "TLS_DHE_DSS_WITH_ARIA_128_CBC_SHA256 (0xc042)");
            CollectionHelper.w(d, 49219, "TLS_DHE_DSS_WITH_ARIA_256_CBC_SHA384 (0xc043)");
            CollectionHelper.w(d, 49220, "TLS_DHE_RSA_WITH_ARIA_128_CBC_SHA256 (0xc044)");
            CollectionHelper.w(d, 49221, "TLS_DHE_RSA_WITH_ARIA_256_CBC_SHA384 (0xc045)");
            CollectionHelper.w(d, 49222, "TLS_DH_anon_WITH_ARIA_128_CBC_SHA256 (0xc046)");
            CollectionHelper.w(d, 49223, "TLS_DH_anon_WITH_ARIA_256_CBC_SHA384 (0xc047)");
            CollectionHelper.w(d, 49224, "TLS_ECDHE_ECDSA_WITH_ARIA_128_CBC_SHA256 (0xc048)");
            CollectionHelper.w(d, 49225, "TLS_ECDHE_ECDSA_WITH_ARIA_256_CBC_SHA384 (0xc049)");
            CollectionHelper.w(d, 49226, "TLS_ECDH_ECDSA_WITH_ARIA_128_CBC_SHA256 (0xc04a)");
            CollectionHelper.w(d, 49227, "TLS_ECDH_ECDSA_WITH_ARIA_256_CBC_SHA384 (0xc04b)");
            CollectionHelper.w(d, 49228, "TLS_ECDHE_RSA_WITH_ARIA_128_CBC_SHA256 (0xc04c)");
            CollectionHelper.w(d, 49229, "TLS_ECDHE_RSA_WITH_ARIA_256_CBC_SHA384 (0xc04d)");
            CollectionHelper.w(d, 49230, "TLS_ECDH_RSA_WITH_ARIA_128_CBC_SHA256 (0xc04e)");
            CollectionHelper.w(d, 49231, "TLS_ECDH_RSA_WITH_ARIA_256_CBC_SHA384 (0xc04f)");
            CollectionHelper.w(d, 49232, "TLS_RSA_WITH_ARIA_128_GCM_SHA256 (0xc050)");
            CollectionHelper.w(d, 49233, "TLS_RSA_WITH_ARIA_256_GCM_SHA384 (0xc051)");
            CollectionHelper.w(d, 49234, "TLS_DHE_RSA_WITH_ARIA_128_GCM_SHA256 (0xc052)");
            CollectionHelper.w(d, 49235, "TLS_DHE_RSA_WITH_ARIA_256_GCM_SHA384 (0xc053)");
            CollectionHelper.w(d, 49236, "TLS_DH_RSA_WITH_ARIA_128_GCM_SHA256 (0xc054)");
            CollectionHelper.w(d, 49237, "TLS_DH_RSA_WITH_ARIA_256_GCM_SHA384 (0xc055)");
            CollectionHelper.w(d, 49238, "TLS_DHE_DSS_WITH_ARIA_128_GCM_SHA256 (0xc056)");
            CollectionHelper.w(d, 49239, "TLS_DHE_DSS_WITH_ARIA_256_GCM_SHA384 (0xc057)");
            CollectionHelper.w(d, 49240, "TLS_DH_DSS_WITH_ARIA_128_GCM_SHA256 (0xc058)");
            CollectionHelper.w(d, 49241, "TLS_DH_DSS_WITH_ARIA_256_GCM_SHA384 (0xc059)");
            CollectionHelper.w(d, 49242, "TLS_DH_anon_WITH_ARIA_128_GCM_SHA256 (0xc05a)");
            CollectionHelper.w(d, 49243, "TLS_DH_anon_WITH_ARIA_256_GCM_SHA384 (0xc05b)");
            CollectionHelper.w(d, 49244, "TLS_ECDHE_ECDSA_WITH_ARIA_128_GCM_SHA256 (0xc05c)");
            CollectionHelper.w(d, 49245, "TLS_ECDHE_ECDSA_WITH_ARIA_256_GCM_SHA384 (0xc05d)");
            CollectionHelper.w(d, 49246, "TLS_ECDH_ECDSA_WITH_ARIA_128_GCM_SHA256 (0xc05e)");
            CollectionHelper.w(d, 49247, "TLS_ECDH_ECDSA_WITH_ARIA_256_GCM_SHA384 (0xc05f)");
            CollectionHelper.w(d, 49248, "TLS_ECDHE_RSA_WITH_ARIA_128_GCM_SHA256 (0xc060)");
            CollectionHelper.w(d, 49249, "TLS_ECDHE_RSA_WITH_ARIA_256_GCM_SHA384 (0xc061)");
            CollectionHelper.w(d, 49250, "TLS_ECDH_RSA_WITH_ARIA_128_GCM_SHA256 (0xc062)");
            CollectionHelper.w(d, 49251, "TLS_ECDH_RSA_WITH_ARIA_256_GCM_SHA384 (0xc063)");
            CollectionHelper.w(d, 49252, "TLS_PSK_WITH_ARIA_128_CBC_SHA256 (0xc064)");
            CollectionHelper.w(d, 49253, "TLS_PSK_WITH_ARIA_256_CBC_SHA384 (0xc065)");
            CollectionHelper.w(d, 49254, "TLS_DHE_PSK_WITH_ARIA_128_CBC_SHA256 (0xc066)");
            CollectionHelper.w(d, 49255, "TLS_DHE_PSK_WITH_ARIA_256_CBC_SHA384 (0xc067)");
            CollectionHelper.w(d, 49256, "TLS_RSA_PSK_WITH_ARIA_128_CBC_SHA256 (0xc068)");
            CollectionHelper.w(d, 49257, "TLS_RSA_PSK_WITH_ARIA_256_CBC_SHA384 (0xc069)");
            CollectionHelper.w(d, 49258, "TLS_PSK_WITH_ARIA_128_GCM_SHA256 (0xc06a)");
            CollectionHelper.w(d, 49259, "TLS_PSK_WITH_ARIA_256_GCM_SHA384 (0xc06b)");
            CollectionHelper.w(d, 49260, "TLS_DHE_PSK_WITH_ARIA_128_GCM_SHA256 (0xc06c)");
            CollectionHelper.w(d, 49261, "TLS_DHE_PSK_WITH_ARIA_256_GCM_SHA384 (0xc06d)");
            CollectionHelper.w(d, 49262, "TLS_RSA_PSK_WITH_ARIA_128_GCM_SHA256 (0xc06e)");
            CollectionHelper.w(d, 49263, "TLS_RSA_PSK_WITH_ARIA_256_GCM_SHA384 (0xc06f)");
            CollectionHelper.w(d, 49264, "TLS_ECDHE_PSK_WITH_ARIA_128_CBC_SHA256 (0xc070)");
            CollectionHelper.w(d, 49265, "TLS_ECDHE_PSK_WITH_ARIA_256_CBC_SHA384 (0xc071)");
            CollectionHelper.w(d, 49266, "TLS_ECDHE_ECDSA_WITH_CAMELLIA_128_CBC_SHA256 (0xc072)");
            CollectionHelper.w(d, 49267, "TLS_ECDHE_ECDSA_WITH_CAMELLIA_256_CBC_SHA384 (0xc073)");
            CollectionHelper.w(d, 49268, "TLS_ECDH_ECDSA_WITH_CAMELLIA_128_CBC_SHA256 (0xc074)");
            CollectionHelper.w(d, 49269, "TLS_ECDH_ECDSA_WITH_CAMELLIA_256_CBC_SHA384 (0xc075)");
            CollectionHelper.w(d, 49270, "TLS_ECDHE_RSA_WITH_CAMELLIA_128_CBC_SHA256 (0xc076)");
            CollectionHelper.w(d, 49271, "TLS_ECDHE_RSA_WITH_CAMELLIA_256_CBC_SHA384 (0xc077)");
            CollectionHelper.w(d, 49272, "TLS_ECDH_RSA_WITH_CAMELLIA_128_CBC_SHA256 (0xc078)");
            CollectionHelper.w(d, 49273, "TLS_ECDH_RSA_WITH_CAMELLIA_256_CBC_SHA384 (0xc079)");
            CollectionHelper.w(d, 49274, "TLS_RSA_WITH_CAMELLIA_128_GCM_SHA256 (0xc07a)");
            CollectionHelper.w(d, 49275, "TLS_RSA_WITH_CAMELLIA_256_GCM_SHA384 (0xc07b)");
            CollectionHelper.w(d, 49276, "TLS_DHE_RSA_WITH_CAMELLIA_128_GCM_SHA256 (0xc07c)");
            CollectionHelper.w(d, 49277, "TLS_DHE_RSA_WITH_CAMELLIA_256_GCM_SHA384 (0xc07d)");
            CollectionHelper.w(d, 49278, "TLS_DH_RSA_WITH_CAMELLIA_128_GCM_SHA256 (0xc07e)");
            CollectionHelper.w(d, 49279, "TLS_DH_RSA_WITH_CAMELLIA_256_GCM_SHA384 (0xc07f)");
            CollectionHelper.w(d, 49280, "TLS_DHE_DSS_WITH_CAMELLIA_128_GCM_SHA256 (0xc080)");
            CollectionHelper.w(d, 49281, "TLS_DHE_DSS_WITH_CAMELLIA_256_GCM_SHA384 (0xc081)");
            CollectionHelper.w(d, 49282, "TLS_DH_DSS_WITH_CAMELLIA_128_GCM_SHA256 (0xc082)");
            CollectionHelper.w(d, 49283, "TLS_DH_DSS_WITH_CAMELLIA_256_GCM_SHA384 (0xc083)");
            CollectionHelper.w(d, 49284, "TLS_DH_anon_WITH_CAMELLIA_128_GCM_SHA256 (0xc084)");
            CollectionHelper.w(d, 49285, "TLS_DH_anon_WITH_CAMELLIA_256_GCM_SHA384 (0xc085)");
            CollectionHelper.w(d, 49286, "TLS_ECDHE_ECDSA_WITH_CAMELLIA_128_GCM_SHA256 (0xc086)");
            CollectionHelper.w(d, 49287, "TLS_ECDHE_ECDSA_WITH_CAMELLIA_256_GCM_SHA384 (0xc087)");
            CollectionHelper.w(d, 49288, "TLS_ECDH_ECDSA_WITH_CAMELLIA_128_GCM_SHA256 (0xc088)");
            CollectionHelper.w(d, 49289, "TLS_ECDH_ECDSA_WITH_CAMELLIA_256_GCM_SHA384 (0xc089)");
            CollectionHelper.w(d, 49290, "TLS_ECDHE_RSA_WITH_CAMELLIA_128_GCM_SHA256 (0xc08a)");
            CollectionHelper.w(d, 49291, "TLS_ECDHE_RSA_WITH_CAMELLIA_256_GCM_SHA384 (0xc08b)");
            CollectionHelper.w(d, 49292, "TLS_ECDH_RSA_WITH_CAMELLIA_128_GCM_SHA256 (0xc08c)");
            CollectionHelper.w(d, 49293, "TLS_ECDH_RSA_WITH_CAMELLIA_256_GCM_SHA384 (0xc08d)");
            CollectionHelper.w(d, 49294, "TLS_PSK_WITH_CAMELLIA_128_GCM_SHA256 (0xc08e)");
            CollectionHelper.w(d, 49295, "TLS_PSK_WITH_CAMELLIA_256_GCM_SHA384 (0xc08f)");
            CollectionHelper.w(d, 49296, "TLS_DHE_PSK_WITH_CAMELLIA_128_GCM_SHA256 (0xc090)");
            CollectionHelper.w(d, 49297, "TLS_DHE_PSK_WITH_CAMELLIA_256_GCM_SHA384 (0xc091)");
            CollectionHelper.w(d, 49298, "TLS_RSA_PSK_WITH_CAMELLIA_128_GCM_SHA256 (0xc092)");
            CollectionHelper.w(d, 49299, "TLS_RSA_PSK_WITH_CAMELLIA_256_GCM_SHA384 (0xc093)");
            CollectionHelper.w(d, 49300, "TLS_PSK_WITH_CAMELLIA_128_CBC_SHA256 (0xc094)");
            CollectionHelper.w(d, 49301, "TLS_PSK_WITH_CAMELLIA_256_CBC_SHA384 (0xc095)");
            CollectionHelper.w(d, 49302, "TLS_DHE_PSK_WITH_CAMELLIA_128_CBC_SHA256 (0xc096)");
            CollectionHelper.w(d, 49303, "TLS_DHE_PSK_WITH_CAMELLIA_256_CBC_SHA384 (0xc097)");
            CollectionHelper.w(d, 49304, "TLS_RSA_PSK_WITH_CAMELLIA_128_CBC_SHA256 (0xc098)");
            CollectionHelper.w(d, 49305, "TLS_RSA_PSK_WITH_CAMELLIA_256_CBC_SHA384 (0xc099)");
            CollectionHelper.w(d, 49306, "TLS_ECDHE_PSK_WITH_CAMELLIA_128_CBC_SHA256 (0xc09a)");
            CollectionHelper.w(d, 49307, "TLS_ECDHE_PSK_WITH_CAMELLIA_256_CBC_SHA384 (0xc09b)");
            CollectionHelper.w(d, 49308, "TLS_RSA_WITH_AES_128_CCM (0xc09c)");
            CollectionHelper.w(d, 49309, "TLS_RSA_WITH_AES_256_CCM (0xc09d)");
            CollectionHelper.w(d, 49310, "TLS_DHE_RSA_WITH_AES_128_CCM (0xc09e)");
            CollectionHelper.w(d, 49311, "TLS_DHE_RSA_WITH_AES_256_CCM (0xc09f)");
            CollectionHelper.w(d, 49312, "TLS_RSA_WITH_AES_128_CCM_8 (0xc0a0)");
            CollectionHelper.w(d, 49313, "TLS_RSA_WITH_AES_256_CCM_8 (0xc0a1)");
            CollectionHelper.w(d, 49314, "TLS_DHE_RSA_WITH_AES_128_CCM_8 (0xc0a2)");
            CollectionHelper.w(d, 49315, "TLS_DHE_RSA_WITH_AES_256_CCM_8 (0xc0a3)");
            CollectionHelper.w(d, 49316, "TLS_PSK_WITH_AES_128_CCM (0xc0a4)");
            CollectionHelper.w(d, 49317, "TLS_PSK_WITH_AES_256_CCM (0xc0a5)");
            CollectionHelper.w(d, 49318, "TLS_DHE_PSK_WITH_AES_128_CCM (0xc0a6)");
            CollectionHelper.w(d, 49319, "TLS_DHE_PSK_WITH_AES_256_CCM (0xc0a7)");
            CollectionHelper.w(d, 49320, "TLS_PSK_WITH_AES_128_CCM_8 (0xc0a8)");
            CollectionHelper.w(d, 49321, "TLS_PSK_WITH_AES_256_CCM_8 (0xc0a9)");
            CollectionHelper.w(d, 49322, "TLS_PSK_DHE_WITH_AES_128_CCM_8 (0xc0aa)");
            CollectionHelper.w(d, 49323, "TLS_PSK_DHE_WITH_AES_256_CCM_8 (0xc0ab)");
            CollectionHelper.w(d, 49324, "TLS_ECDHE_ECDSA_WITH_AES_128_CCM (0xc0ac)");
            CollectionHelper.w(d, 49325, "TLS_ECDHE_ECDSA_WITH_AES_256_CCM (0xc0ad)");
            CollectionHelper.w(d, 49326, "TLS_ECDHE_ECDSA_WITH_AES_128_CCM_8 (0xc0ae)");
            CollectionHelper.w(d, 49327, "TLS_ECDHE_ECDSA_WITH_AES_256_CCM_8 (0xc0af)");
            CollectionHelper.w(d, 52243, "TLS_ECDHE_RSA_WITH_CHACHA20_POLY1305_SHA256 (0xcc13)");
            CollectionHelper.w(d, 52244, "TLS_ECDHE_ECDSA_WITH_CHACHA20_POLY1305_SHA256 (0xcc14)");
            CollectionHelper.w(d, 52245, "TLS_DHE_RSA_WITH_CHACHA20_POLY1305_SHA256 (0xcc15)");
            CollectionHelper.w(d, 65278, "SSL_RSA_FIPS_WITH_DES_CBC_SHA (0xfefe)");
            CollectionHelper.w(d, 65279, "SSL_RSA_FIPS_WITH_3DES_EDE_CBC_SHA (0xfeff)");
            CollectionHelper.w(d, 65504, "SSL_RSA_FIPS_WITH_3DES_EDE_CBC_SHA (0xffe0)");
            CollectionHelper.w(d, 65505, "SSL_RSA_FIPS_WITH_DES_CBC_SHA (0xffe1)");
            // These keys exceed 0xffff (65664 is 0x010080), giving three-byte codes that still fit
            // the int key. A CipherSuite built with such a code would go into suitesByCode but
            // would be kept out of registeredSuites by the 0xff0000 test in the constructor.
            CollectionHelper.w(d, 65664, "SSL2_RC4_128_WITH_MD5 (0x010080)");
            CollectionHelper.w(d, 131200, "SSL2_RC4_128_EXPORT40_WITH_MD5 (0x020080)");
            CollectionHelper.w(d, 196736, "SSL2_RC2_128_CBC_WITH_MD5 (0x030080)");
            CollectionHelper.w(d, 262272, "SSL2_RC2_128_CBC_EXPORT40_WITH_MD5 (0x040080)");
            CollectionHelper.w(d, 327808, "SSL2_IDEA_128_CBC_WITH_MD5 (0x050080)");
            CollectionHelper.w(d, 393280, "SSL2_DES_64_CBC_WITH_MD5 (0x060040)");
            CollectionHelper.w(d, 458944, "SSL2_DES_192_EDE3_CBC_WITH_MD5 (0x0700c0)");
            // Codes from 4865 (0x1301) are added after much larger codes, so lookup here does not
            // depend on entries being in ascending order.
            CollectionHelper.w(d, 4865, "TLS_AES_128_GCM_SHA256 (0x1301)");
            CollectionHelper.w(d, 4866, "TLS_AES_256_GCM_SHA384 (0x1302)");
            CollectionHelper.w(d, 4867, "TLS_CHACHA20_POLY1305_SHA256 (0x1303)");
            CollectionHelper.w(d, 4868, "TLS_AES_256_GCM_SHA384 (0x1304)");
            CollectionHelper.w(d, 4869, "TLS_AES_128_GCM_SHA256 (0x1305)");
            NameMap m = d;
            return m;
        }
        /// <summary>
        /// These two instances use key exchange code 0. For that code GetKeyExchangeName returns
        /// null, and IsRsaKeyExchange, IsDhStaticKeyExchange, IsDhAnonymous and IsDesBased all
        /// return false. Their trailer length is 0, where every other instance passes 12, and their
        /// protocol version is 772 (0x0304). GetNonceLength returns a fixed 12 only for their
        /// codes, 4865 and 4866.
        /// </summary>
        internal static CipherSuite Tls13Aes128GcmSha256 = new CipherSuite("TLS_AES_128_GCM_SHA256", 4865, 0, 3, "AES-GCM", 128, 1, 0, 772, true);
        internal static CipherSuite Tls13Aes256GcmSha384 = new CipherSuite("TLS_AES_256_GCM_SHA384", 4866, 0, 4, "AES-GCM", 256, 2, 0, 772, true);
        internal static CipherSuite DheRsaAes256CbcSha256 = new CipherSuite("TLS_DHE_RSA_WITH_AES_256_CBC_SHA256", 107, 7, 3, "AES", 256, 1, 12, 771, true);
        internal static CipherSuite DheDssAes256CbcSha256 = new CipherSuite("TLS_DHE_DSS_WITH_AES_256_CBC_SHA256", 106, 5, 3, "AES", 256, 1, 12, 771, true);
        /// <summary>
        /// Instances built with the eight-argument constructor register themselves and take
        /// protocol version 768 (0x0300). FilterSuites therefore keeps them for any m of 768 or
        /// more, while those passing 771 are dropped when m is below 771.
        /// </summary>
        internal static CipherSuite DheRsaAes256CbcSha = new CipherSuite("TLS_DHE_RSA_WITH_AES_256_CBC_SHA", 57, 7, 2, "AES", 256, 1, 12);
        internal static CipherSuite DheDssAes256CbcSha = new CipherSuite("TLS_DHE_DSS_WITH_AES_256_CBC_SHA", 56, 5, 2, "AES", 256, 1, 12);
        internal static CipherSuite DheRsaAes128CbcSha256 = new CipherSuite("TLS_DHE_RSA_WITH_AES_128_CBC_SHA256", 103, 7, 3, "AES", 128, 1, 12, 771, true);
        internal static CipherSuite DheDssAes128CbcSha256 = new CipherSuite("TLS_DHE_DSS_WITH_AES_128_CBC_SHA256", 64, 5, 3, "AES", 128, 1, 12, 771, true);
        internal static CipherSuite DheRsaAes128CbcSha = new CipherSuite("TLS_DHE_RSA_WITH_AES_128_CBC_SHA", 51, 7, 2, "AES", 128, 1, 12);
        internal static CipherSuite DheDssAes128CbcSha = new CipherSuite("TLS_DHE_DSS_WITH_AES_128_CBC_SHA", 50, 5, 2, "AES", 128, 1, 12);
        internal static CipherSuite DheRsa3DesEdeCbcSha = new CipherSuite("TLS_DHE_RSA_WITH_3DES_EDE_CBC_SHA", 22, 7, 2, "3DES", 192, 1, 12);
        internal static CipherSuite DheDss3DesEdeCbcSha = new CipherSuite("TLS_DHE_DSS_WITH_3DES_EDE_CBC_SHA", 19, 5, 2, "3DES", 192, 1, 12);
        internal static CipherSuite DheRsaDesCbcSha = new CipherSuite("TLS_DHE_RSA_WITH_DES_CBC_SHA", 21, 7, 2, "DES", 64, 1, 12);
        internal static CipherSuite DheDssDesCbcSha = new CipherSuite("TLS_DHE_DSS_WITH_DES_CBC_SHA", 18, 5, 2, "DES", 64, 1, 12);
        /// <summary>
        /// The EXPORT-named instances use key exchange codes 6, 8, 2 and 10, exactly the codes
        /// IsDesBased tests. FilterSuites drops them unless r is true, and SelectBestSuite skips
        /// them unless aa is true. Their 40-bit key size becomes 5 bytes in the constructor.
        /// </summary>
        internal static CipherSuite DheDssExportDes40CbcSha = new CipherSuite("TLS_DHE_DSS_EXPORT_WITH_DES40_CBC_SHA", 17, 6, 2, "DES", 40, 1, 12);
        internal static CipherSuite DheRsaExportDes40CbcSha = new CipherSuite("TLS_DHE_RSA_EXPORT_WITH_DES40_CBC_SHA", 20, 8, 2, "DES", 40, 1, 12);
        internal static CipherSuite RsaAes256CbcSha256 = new CipherSuite("TLS_RSA_WITH_AES_256_CBC_SHA256", 61, 1, 3, "AES", 256, 1, 12, 771, true);
        internal static CipherSuite DhAnonAes256CbcSha256 = new CipherSuite("TLS_DH_ANON_WITH_AES_256_CBC_SHA256", 109, 9, 3, "AES", 256, 1, 12, 771, true);
        internal static CipherSuite RsaAes256CbcSha = new CipherSuite("TLS_RSA_WITH_AES_256_CBC_SHA", 53, 1, 2, "AES", 256, 1, 12);
        internal static CipherSuite DhAnonAes256CbcSha = new CipherSuite("TLS_DH_ANON_WITH_AES_256_CBC_SHA", 58, 9, 2, "AES", 256, 1, 12);
        internal static CipherSuite RsaAes128CbcSha256 = new CipherSuite("TLS_RSA_WITH_AES_128_CBC_SHA256", 60, 1, 3, "AES", 128, 1, 12, 771, true);
        internal static CipherSuite DhAnonAes128CbcSha256 = new CipherSuite("TLS_DH_ANON_WITH_AES_128_CBC_SHA256", 108, 9, 3, "AES", 128, 1, 12, 771, true);
        internal static CipherSuite RsaAes128CbcSha = new CipherSuite("TLS_RSA_WITH_AES_128_CBC_SHA", 47, 1, 2, "AES", 128, 1, 12);
        internal static CipherSuite DhAnonAes128CbcSha = new CipherSuite("TLS_DH_ANON_WITH_AES_128_CBC_SHA", 52, 9, 2, "AES", 128, 1, 12);
        internal static CipherSuite RsaTripleDesEdeCbcSha = new CipherSuite("TLS_RSA_WITH_3DES_EDE_CBC_SHA", 10, 1, 2, "3DES", 192, 1, 12);
        internal static CipherSuite DhAnonTripleDesEdeCbcSha = new CipherSuite("TLS_DH_ANON_WITH_3DES_EDE_CBC_SHA", 27, 9, 2, "3DES", 192, 1, 12);
        internal static CipherSuite RsaDesCbcSha = new CipherSuite("TLS_RSA_WITH_DES_CBC_SHA", 9, 1, 2, "DES", 64, 1, 12);
        internal static CipherSuite DhAnonDesCbcSha = new CipherSuite("TLS_DH_ANON_WITH_DES_CBC_SHA", 26, 9, 2, "DES", 64, 1, 12);
        internal static CipherSuite RsaExportDes40CbcSha = new CipherSuite("TLS_RSA_EXPORT_WITH_DES40_CBC_SHA", 8, 2, 2, "DES", 40, 1, 12);
        internal static CipherSuite DhAnonExportDes40CbcSha = new CipherSuite("TLS_DH_anon_EXPORT_WITH_DES40_CBC_SHA", 25, 10, 2, "DES", 40, 1, 12);
        /// <summary>
        /// The hash code argument is 1 for the two MD5-named instances here and 2 for the SHA-named
        /// one. Code 1 also makes GetInnerPad and GetOuterPad choose the 48-byte arrays.
        /// </summary>
        internal static CipherSuite RsaRc4128Md5 = new CipherSuite("TLS_RSA_WITH_RC4_128_MD5", 4, 1, 1, "RC4", 128, 1, 12);
        internal static CipherSuite RsaRc4128Sha = new CipherSuite("TLS_RSA_WITH_RC4_128_SHA", 5, 1, 2, "RC4", 128, 1, 12);
        internal static CipherSuite DhAnonRc4128Md5 = new CipherSuite("TLS_DH_anon_WITH_RC4_128_MD5", 24, 9, 1, "RC4", 128, 1, 12);
        internal static CipherSuite RsaAes128GcmSha256 = new CipherSuite("TLS_RSA_WITH_AES_128_GCM_SHA256", 156, 1, 3, "AES-GCM", 128, 1, 12, 771, true);
        /// <summary>
        /// The seventh argument is 2 only for the SHA384-named instances (including
        /// TLS_AES_256_GCM_SHA384 above) and 1 for all others. GetMinimumVersion returns it
        /// unchanged.
        /// </summary>
        internal static CipherSuite RsaAes256GcmSha384 = new CipherSuite("TLS_RSA_WITH_AES_256_GCM_SHA384", 157, 1, 4, "AES-GCM", 256, 2, 12, 771, true);
        internal static CipherSuite DheRsaAes128GcmSha256 = new CipherSuite("TLS_DHE_RSA_WITH_AES_128_GCM_SHA256", 158, 7, 3, "AES-GCM", 128, 1, 12, 771, true);
        internal static CipherSuite DheRsaAes256GcmSha384 = new CipherSuite("TLS_DHE_RSA_WITH_AES_256_GCM_SHA384", 159, 7, 4, "AES-GCM", 256, 2, 12, 771, true);
        internal static CipherSuite DhRsaAes128GcmSha256 = new CipherSuite("TLS_DH_RSA_WITH_AES_128_GCM_SHA256", 160, 4, 3, "AES-GCM", 128, 1, 12, 771, true);
        internal static CipherSuite DhRsaAes256GcmSha384 = new CipherSuite("TLS_DH_RSA_WITH_AES_256_GCM_SHA384", 161, 4, 4, "AES-GCM", 256, 2, 12, 771, true);
        internal static CipherSuite DheDssAes128GcmSha256 = new CipherSuite("TLS_DHE_DSS_WITH_AES_128_GCM_SHA256", 162, 5, 3, "AES-GCM", 128, 1, 12, 771, true);
        internal static CipherSuite DheDssAes256GcmSha384 = new CipherSuite("TLS_DHE_DSS_WITH_AES_256_GCM_SHA384", 163, 5, 4, "AES-GCM", 256, 2, 12, 771, true);
        internal static CipherSuite DhDssAes128GcmSha256 = new CipherSuite("TLS_DH_DSS_WITH_AES_128_GCM_SHA256", 164, 3, 3, "AES-GCM", 128, 1, 12, 771, true);
        internal static CipherSuite DhDssAes256GcmSha384 = new CipherSuite("TLS_DH_DSS_WITH_AES_256_GCM_SHA384", 165, 3, 4, "AES-GCM", 256, 2, 12, 771, true);
        internal static CipherSuite DhAnonAes128GcmSha256 = new CipherSuite("TLS_DH_anon_WITH_AES_128_GCM_SHA256", 166, 9, 3, "AES-GCM", 128, 1, 12, 771, true);
        internal static CipherSuite DhAnonAes256GcmSha384 = new CipherSuite("TLS_DH_anon_WITH_AES_256_GCM_SHA384", 167, 9, 4, "AES-GCM", 256, 2, 12, 771, true);
        /// <summary>
        /// Holds 48 bytes of 0x36 and is returned by GetInnerPad when hashAlgorithm is 1. The array
        /// is public and shared, so writing into it would change the pad for every suite.
        /// </summary>
        public static byte[] Md5InnerPad = new byte[]{
            0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36,
            0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36,
            0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36,
            0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36,
            0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36,
            0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36};
        /// <summary>
        /// Holds 40 bytes of 0x36 and is returned by GetInnerPad for any hashAlgorithm other than
        /// 1.
        /// </summary>
        public static byte[] SslInnerPad = new byte[]{
            0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36,
            0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36,
            0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36,
            0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36,
            0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36, 0x36};
        /// <summary>
        /// Holds 48 bytes of 0x5c, the outer counterpart of Md5InnerPad, and is returned by
        /// GetOuterPad when hashAlgorithm is 1.
        /// </summary>
        public static byte[] Md5OuterPad = new byte[]{
            0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c,
            0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c,
            0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c,
            0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c,
            0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c,
            0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c};
        /// <summary>
        /// Holds 40 bytes of 0x5c and is returned by GetOuterPad for every other hash code.
        /// </summary>
        public static byte[] SslOuterPad = new byte[]{
            0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c,
            0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c,
            0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c,
            0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c,
            0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c, 0x5c};
        /// <summary>
        /// Suite name as passed to the constructor. FindByName compares it exactly, and MatchesName
        /// searches for its upper-case form.
        /// </summary>
        private System.String name;
        /// <summary>
        /// Numeric suite code. It keys suitesByCode, is what FilterSuites returns, and drives the
        /// special cases in GetNonceLength.
        /// </summary>
        private System.Int32 code;
        /// <summary>
        /// Small integer key exchange code. The static instances use values 0 to 10, and
        /// GetKeyExchangeName and the Is... predicates classify suites by it.
        /// </summary>
        private System.Int32 keyExchange;
        /// <summary>
        /// Hash code. Values 1 to 4 select an engine in CreateHashEngine and a name in GetHashName.
        /// Value 5 has a name but no engine, and any other value yields null from both.
        /// </summary>
        private System.Int32 hashAlgorithm;
        /// <summary>
        /// Holds the constructor's seventh argument, which GetMinimumVersion returns when its
        /// version check passes.
        /// </summary>
        private System.Int32 minimumVersion;
        /// <summary>
        /// Holds the eighth constructor argument, read only by GetTrailerLength. It is 12 for most
        /// instances and 0 for codes 4865 and 4866.
        /// </summary>
        private System.Int32 trailerLength;
        /// <summary>
        /// Cipher name passed to CryptoApi.LJ by Initialize. GetIvLength compares it exactly
        /// against "DES".
        /// </summary>
        private System.String cipherName;
        /// <summary>
        /// Key size in bytes. The constructor divides the bit count by 8, and Clone multiplies by 8
        /// again, so the round trip is exact for multiples of 8 (all shown values are).
        /// </summary>
        private System.Int32 keySize;
        /// <summary>
        /// Created by Initialize from hashAlgorithm, keyed by SetMacKey and used by ComputeMac and
        /// GetMacLength. It is null until Initialize runs.
        /// </summary>
        private HashEngine hashEngine;
        /// <summary>
        /// Last key given to SetMacKey, kept so GetPendingSecret can return it. It is the same
        /// array reference the caller passed.
        /// </summary>
        private System.Byte[] pendingSecret;
        /// <summary>
        /// Null until Initialize runs. IsAead and IsStreamCipher classify the suite by this
        /// object's runtime type.
        /// </summary>
        private System.Security.Cryptography.SymmetricAlgorithm cipher;
        /// <summary>
        /// Created from cipher on the first GetEncryptor call and reused on every later call.
        /// </summary>
        private System.Security.Cryptography.ICryptoTransform encryptor;
        private System.Security.Cryptography.ICryptoTransform decryptor;
        /// <summary>
        /// Independent of pendingSecret. Only SetMacSecret writes it, and only GetMacSecret reads
        /// it in this class.
        /// </summary>
        private System.Byte[] macSecret;
        /// <summary>
        /// Protocol version used by FilterSuites and SelectBestSuite. It is 768 unless the
        /// ten-argument constructor supplies another value.
        /// </summary>
        private System.Int32 protocolVersion;
        /// <summary>
        /// Shortest form: it registers the instance and takes protocol version 768 through the
        /// constructor chain.
        /// </summary>
        public CipherSuite(System.String d, System.Int32 m, System.Int32 r, System.Int32 v, System.String aa, System.Int32 ab, System.Int32 ac, System.Int32 ad) : this(d, m, r, v, aa, ab, ac, ad, true)
        {
        }
        public CipherSuite(System.String d, System.Int32 m, System.Int32 r, System.Int32 v, System.String aa, System.Int32 ab, System.Int32 ac, System.Int32 ad, System.Boolean ae)
                            :
                            this(d, m, r, v, aa, ab, ac, ad, 768, ae)
        {
        }
        /// <summary>
        /// Stores the suite parameters without creating any cryptographic objects; Initialize does
        /// that. When af is true, the instance is passed to CollectionHelper.w for suitesByCode
        /// under its code. If that code also has no bits in 0xff0000, the instance is appended to
        /// registeredSuites. Clone passes false, so copies never join the shared collections.
        /// </summary>
        public CipherSuite(System.String d, System.Int32 m, System.Int32 r, System.Int32 v, System.String aa, System.Int32 ab, System.Int32 ac, System.Int32 ad, System.Int32 ae, System.Boolean af)
        {
            name = d;
            code = m;
            keyExchange = r;
            hashAlgorithm = v;
            minimumVersion = ac;
            trailerLength = ad;
            cipherName = aa;
            // Converts bits to bytes by integer division: 256 becomes 32, 192 becomes 24 and 40
            // becomes 5.
            keySize = ab / 8;
            this.protocolVersion = ae;
            System.Boolean ag = !af;
            if (!ag)
            {

                CollectionHelper.w(suitesByCode, m, this);
                // Masks bits 16 to 23 of the code. 0x002f passes and is listed, while a code such
                // as 0x010080 would be mapped but not listed, so FilterSuites and FindByName would
                // not see it.
                ag = !((m & 0xff0000) == 0);
                if (!ag)
                {

                    registeredSuites.Add(this);
                }
            }
        }
        /// <summary>
        /// Must run before any member that touches cipher or hashEngine. It replaces both, so a
        /// second call drops any key, IV and MAC key set earlier. The cached encryptor and
        /// decryptor fields are left as they were.
        /// </summary>
        public void Initialize()
        {
            // The cipher object comes from CryptoApi.LJ for the cipher name ("AES", "AES-GCM",
            // "3DES", "DES" and "RC4" in the shown instances). A null result raises
            // CryptographicException with the name in the message.
            cipher = CryptoApi.LJ(cipherName);
            System.Boolean d = !(cipher == null);
            if (!d)
            {
                throw new System.Security.Cryptography.CryptographicException("Cipher Algorithm '" + cipherName + "' not supported");
            }
            // Only non-AEAD ciphers are given CipherMode.CBC and PaddingMode.None. With no padding
            // mode, Encrypt adds no padding, so callers supply data already sized for the cipher.
            d = IsAead();
            if (!d)
            {
                CryptoApi.P(cipher, System.Security.Cryptography.CipherMode.CBC);
                CryptoApi.V(cipher, System.Security.Cryptography.PaddingMode.None);
            }

            // This runs last, so a failed cipher lookup throws before any hash engine is made.
            hashEngine = CreateHashEngine();
        }
        public System.String GetCipherName()
        {
            System.String d = cipherName;
            return d;
        }
        /// <summary>
        /// Divides the value CryptoApi.LF returns for the hash engine by 8. It needs Initialize
        /// first, because hashEngine is null before that.
        /// </summary>
        public System.Int32 GetMacLength()
        {
            System.Int32 d = CryptoApi.LF(hashEngine) / 8;
            return d;
        }
        /// <summary>
        /// Reads BlockSize directly from the cipher. For SymmetricAlgorithm that is in bits, so
        /// GetIvLength and GetNonceLength divide it by 8. It throws NullReferenceException before
        /// Initialize.
        /// </summary>
        public System.Int32 GetBlockSize()
        {
            System.Int32 d = cipher.BlockSize;
            return d;
        }
        public System.Int32 GetKeySize()
        {
            System.Int32 d = keySize;
            return d;
        }
        /// <summary>
        /// For the export key exchange codes (see IsDesBased), the length is 8 when the cipher name
        /// is exactly "DES" and 16 otherwise. For other suites, a stream cipher uses the key length
        /// in bytes and a block cipher uses the block size in bytes. Example:
        /// TLS_RSA_EXPORT_WITH_DES40_CBC_SHA has key exchange code 2 and name "DES", giving 8.
        /// </summary>
        public System.Int32 GetIvLength()
        {
            System.Int32 d;
            System.Boolean m = !IsDesBased();
            if (!m)
            {
                d = cipherName.Equals("DES") ? 8 : 16;
            }
            else
            {
                // Example: TLS_RSA_WITH_AES_128_CBC_SHA has key exchange code 1, so this branch
                // runs, and a 128-bit block gives 128 / 8 = 16.
                d = IsStreamCipher() ? GetKeySize() : GetBlockSize() / 8;
            }

            return d;
        }


        /// <summary>
        /// Only codes 4865 and 4866 get a fixed 12. Every other suite, including the GCM instances
        /// with other codes, uses block size divided by 8, e.g. 16 for a 128-bit block.
        /// </summary>
        public System.Int32 GetNonceLength()
        {
            System.Int32 d;
            System.Boolean m = code != 4865 && !(code == 4866);
            if (!m)
            {
                d = 12;
            }
            else
            {
                d = GetBlockSize() / 8;
            }

            return d;
        }
        public System.Int32 GetKeyExchange()
        {
            System.Int32 d = keyExchange;
            return d;
        }
        /// <summary>
        /// Groups the key exchange codes: 1–2 give RSA, 3–4 give DH, 5–8 give DH Ephemeral and 9–10
        /// give DH Anonymous. Any other value, such as the 0 used by codes 4865 and 4866, gives
        /// null, so callers must handle a null name.
        /// </summary>
        public System.String GetKeyExchangeName()
        {
            System.String d;
            switch (this.GetKeyExchange())
            {

                case 1:
                case 2:
                    d = "RSA";
                    break;

                case 3:
                case 4:
                    d = "DH";
                    break;

                case 5:
                case 6:
                case 7:
                case 8:
                    d = "DH Ephemeral";
                    break;

                case 9:
                case 10:
                    d = "DH Anonymous";
                    break;

                default:
                    d = null;
                    break;

            }

            return d;
        }
        /// <summary>
        /// The IV m is passed to CryptoApi.j only when it is non-null and non-empty, so an empty IV
        /// leaves the cipher's current one in place. The key d is always passed to CryptoApi.q.
        /// Call this before the first GetEncryptor or GetDecryptor, because those cache the
        /// transform they create.
        /// </summary>
        public void SetKeyAndIv(System.Byte[] d, System.Byte[] m)
        {
            System.Boolean r = m == null || !(m.Length > 0);
            if (!r)
            {
                CryptoApi.j(cipher, m);
            }

            CryptoApi.q(cipher, d);
        }
        public System.Byte[] GetCipherIv()
        {
            System.Byte[] d = CryptoApi.Ls(cipher);
            return d;
        }
        /// <summary>
        /// Keys the hash engine and keeps the same array as the pending secret. It needs Initialize
        /// first so that hashEngine exists.
        /// </summary>
        public void SetMacKey(System.Byte[] d)
        {
            CryptoApi.U(hashEngine, d);
            pendingSecret = d;
        }
        public void SetMacSecret(System.Byte[] d)
        {
            macSecret = d;
        }
        public System.Byte[] GetMacSecret()
        {
            System.Byte[] d = macSecret;
            return d;
        }
        /// <summary>
        /// Returns 16 for any AEAD cipher and 0 otherwise. Unlike GetNonceLength, it does not look
        /// at the suite code.
        /// </summary>
        public System.Int32 GetExplicitIvLength()
        {
            System.Int32 d = IsAead()? 16: 0;
            return d;
        }
        public System.Byte[] GetPendingSecret()
        {
            System.Byte[] d = pendingSecret;
            return d;
        }
        /// <summary>
        /// Both type tests return false until Initialize has run, because a null reference matches
        /// no type.
        /// </summary>
        public System.Boolean IsStreamCipher()
        {
            System.Boolean d = cipher is StreamCipher;
            return d;
        }
        public System.Boolean IsAead()
        {
            System.Boolean d = cipher is AeadCipher;
            return d;
        }
        /// <summary>
        /// Creates the transform on the first call and caches it, so every later call returns the
        /// same object. The key and IV therefore need to be in place before that first call. The
        /// encryptor and decryptor are cached separately.
        /// </summary>
        public System.Security.Cryptography.ICryptoTransform GetEncryptor()
        {
            System.Security.Cryptography.ICryptoTransform d;
            System.Boolean m = !(this.encryptor == null);
            if (!m)
            {
                this.encryptor = cipher.CreateEncryptor();
            }

            d = this.encryptor;
            return d;
        }
        /// <summary>
        /// Same caching as GetEncryptor, applied to the decryptor field.
        /// </summary>
        public System.Security.Cryptography.ICryptoTransform GetDecryptor()
        {
            System.Security.Cryptography.ICryptoTransform d;
            System.Boolean m = !(decryptor == null);
            if (!m)
            {
                decryptor = cipher.CreateDecryptor();
            }

            d = decryptor;
            return d;
        }
        /// <summary>
        /// hashAlgorithm 1 selects the 48-byte array, and every other code, including the SHA256
        /// and SHA384 suites, selects the 40-byte one. The shared array itself is returned, not a
        /// copy.
        /// </summary>
        public System.Byte[] GetInnerPad()
        {
            System.Byte[] d;
            System.Boolean m = !(hashAlgorithm == 1);
            if (!m)
            {
                d = Md5InnerPad;
            }
            else
            {
                d = SslInnerPad;
            }

            return d;
        }
        /// <summary>
        /// Follows the same 1-versus-other split as GetInnerPad, returning the shared 48-byte or
        /// 40-byte outer array.
        /// </summary>
        public System.Byte[] GetOuterPad()
        {
            System.Byte[] d;
            System.Boolean m = !(hashAlgorithm == 1);
            if (!m)
            {
                d = Md5OuterPad;
            }
            else
            {
                d = SslOuterPad;
            }

            return d;
        }
        /// <summary>
        /// Gives a name for hash codes 1 to 5 and null for other codes. Code 5 has a name here, but
        /// CreateHashEngine returns null for it.
        /// </summary>
        public System.String GetHashName()
        {
            System.String d;
            switch (hashAlgorithm)
            {

                case 1:
                    d = "MD5";
                    break;

                case 2:
                    d = "SHA1";
                    break;

                case 3:
                    d = "SHA256";

                    break;

                case 4:
                    d = "SHA384";
                    break;

                case 5:
                    d = "SHA512";
                    break;

                default:
                    d = null;
                    break;

            }

            return d;
        }
        public System.Int32 GetHashAlgorithm()
        {
            System.Int32 d = hashAlgorithm;
            return d;
        }
        /// <summary>
        /// Hashes d with the single engine this instance keyed in SetMacKey. ComputeMacOnce, by
        /// contrast, builds a fresh engine for each call.
        /// </summary>
        public System.Byte[] ComputeMac(System.Byte[] d)
        {
            System.Byte[] m = hashEngine.ComputeHash(d);
            return m;
        }
        /// <summary>
        /// Does nothing for non-AEAD ciphers. For AEAD ciphers, a non-empty r selects the
        /// decryptor, which receives d, m and r. A null or empty r selects the encryptor, which
        /// receives d, m and the constant 128 in place of r. Either path also creates and caches
        /// the transform if this is its first use.
        /// </summary>
        public void InitAeadNonce(System.Byte[] d, System.Byte[] m, System.Byte[] r)
        {
            AeadCipher.AeadDecryptor v;
            AeadCipher.AeadEncryptor aa;
            System.Boolean ab = IsAead();
            if (!ab)
            {
                return ;
            }

            ab = r == null || !(r.Length > 0);
            if (!ab)
            {
                v = (AeadCipher.AeadDecryptor)GetDecryptor();
                v.U(d, m, r);
            }
            else
            {
                aa = (AeadCipher.AeadEncryptor)GetEncryptor();
                aa.U(d, m, 128);
            }

        }
        /// <summary>
        /// Transforms d in place: the output buffer is d itself, so the caller's array is
        /// overwritten, and the count returned by TransformBlock is unused. For non-AEAD ciphers
        /// that array is the result. For AEAD ciphers, TransformFinalBlock then runs on
        /// CryptoConstants.byt, and its output is combined by TlsRecordCrypto.T with the
        /// transformed bytes and the encryptor's hI() value.
        /// </summary>
        public System.Byte[] Encrypt(System.Byte[] d)
        {
            System.Security.Cryptography.ICryptoTransform m = GetEncryptor();
            System.Byte[] r = d;
            System.Int32 v = m.TransformBlock(d, 0, d.Length, r, 0);
            System.Byte[] aa, ab;
            System.Boolean ac = !IsAead();
            if (!ac)
            {
                aa = m.TransformFinalBlock(CryptoConstants.byt, 0, 0);
                r = TlsRecordCrypto.T(r, aa, ((AeadCipher.AeadEncryptor)m).hI());
            }

            ab = r;
            return ab;
        }
        /// <summary>
        /// Mirror of Encrypt using the cached decryptor: d is overwritten in place. For AEAD
        /// ciphers, the final block output and the transformed bytes are passed to
        /// TlsRecordCrypto.j, and its result is returned.
        /// </summary>
        public System.Byte[] Decrypt(System.Byte[] d)
        {
            System.Security.Cryptography.ICryptoTransform m = GetDecryptor();
            System.Byte[] r = d;
            System.Int32 v = m.TransformBlock(d, 0, d.Length, r, 0);
            System.Byte[] aa, ab;
            System.Boolean ac = !IsAead();
            if (!ac)
            {
                aa = m.TransformFinalBlock(CryptoConstants.byt, 0, 0);
                r = TlsRecordCrypto.j(r, aa);
            }

            ab = r;
            return ab;
        }
        public System.Int32 GetSuiteCode()
        {
            System.Int32 d = code;
            return d;
        }
        /// <summary>
        /// True for key exchange codes 9 and 10, which the DH_anon instances use for their plain
        /// and export forms.
        /// </summary>
        public System.Boolean IsDhAnonymous()
        {
            System.Boolean d = keyExchange == 9 || keyExchange == 10;
            return d;
        }
        /// <summary>
        /// True for codes 1, 2, 4, 7 and 8. Among the static instances, that covers the RSA, DH_RSA
        /// and DHE_RSA suites and the RSA and DHE_RSA export ones. SelectBestSuite pairs this test
        /// with m.CO() returning 1.
        /// </summary>
        public System.Boolean IsRsaKeyExchange()
        {
            System.Boolean d = keyExchange == 1 || keyExchange == 2 || keyExchange == 4 || keyExchange == 7 || keyExchange == 8;
            return d;
        }
        /// <summary>
        /// True for codes 3, 5 and 6, which the static instances use for DH_DSS, DHE_DSS and
        /// DHE_DSS export suites. SelectBestSuite pairs this test with m.CO() returning 2.
        /// </summary>
        public System.Boolean IsDhStaticKeyExchange()
        {
            System.Boolean d = keyExchange == 3 || keyExchange == 5 || keyExchange == 6;
            return d;
        }
        /// <summary>
        /// True for codes 2, 6, 8 and 10, the codes the EXPORT-named instances pass. It does not
        /// look at cipherName, so an export suite with any cipher matches.
        /// </summary>
        public System.Boolean IsDesBased()
        {
            System.Boolean d = keyExchange == 2 || keyExchange == 8 || keyExchange == 6 || keyExchange == 10;
            return d;
        }
        /// <summary>
        /// Substring test in which d is the text searched: the upper-cased suite name must appear
        /// somewhere in d. A list naming only TLS_RSA_WITH_AES_128_CBC_SHA256 therefore also
        /// matches TLS_RSA_WITH_AES_128_CBC_SHA. Names stored as TLS_DH_anon_... match only in
        /// upper case. d must not be null.
        /// </summary>
        public System.Boolean MatchesName(System.String d)
        {
            System.Boolean m = d.IndexOf((System.String) name.ToUpper()) >= 0;
            return m;
        }
        /// <summary>
        /// Returns the stored seventh constructor argument when d is 771 or SuiteValidator.O
        /// returns true for the low 16 bits of d, and 0 otherwise. Example: for
        /// TLS_RSA_WITH_AES_256_GCM_SHA384 and d = 771, the result is 2.
        /// </summary>
        public System.Int32 GetMinimumVersion(System.Int32 d)
        {
            System.Int32 m;
            System.Boolean r = d != 771 && !SuiteValidator.O((short)(d & 0xffff));
            if (!r)
            {
                m = minimumVersion;
            }
            else
            {
                m = 0;
            }
            return m;
        }
        public System.Int32 GetTrailerLength()
        {
            System.Int32 d = trailerLength;
            return d;
        }
        /// <summary>
        /// Builds the list of codes to offer. It starts from every registered suite in declaration
        /// order, or from the suites named in d. Export suites are then removed unless r is true,
        /// and protocol version limits apply through m and v. The surviving codes are returned in
        /// list order. d must be non-null.
        /// </summary>
        public static System.Int32[] FilterSuites(System.String d, System.Int32 m, System.Boolean r, System.Int32 v)
        {
            ObjectList2 aa = new ObjectList2();
            System.Int32 ab = 0;
            while (ab < registeredSuites.K())
            {

                aa.Add(registeredSuites.S(ab));
                ab++;
            }

            System.String[] ac;
            // Without a "*" in d, the copy just built is discarded and replaced by the pieces
            // StringHelper.r returns for d and ";". Each piece is resolved by exact name, unknown
            // names are dropped and a repeated name appears twice. A "*" anywhere in d, as in
            // "AES*", keeps the full registered list.
            if (d.IndexOf("*") == -1)
            {

                ac = StringHelper.r(d, ";", true);
                aa = new ObjectList2();
                ab = 0;
                while (ab < ac.Length)
                {

                    CipherSuite ad = FindByName(ac[ab]);
                    if (ad != null)
                    {

                        aa.Add(ad);
                    }

                    ab++;
                }

            }

            // When r is false, every suite passing IsDesBased is left out of a new list, and the
            // rest keep their order.
            if (!r)
            {
                ObjectList2 ae = aa;
                aa = new ObjectList2();
                ab = 0;
                while (ab < ae.K())
                {

                    CipherSuite ad = (CipherSuite)ae.S(ab);
                    if (!ad.IsDesBased())
                    {

                        aa.Add(ad);
                    }

                    ab++;
                }

            }

            // Walks from the last index down and calls c on each failing entry. An entry fails
            // when its protocol version exceeds m, or when v is 12288 and its version is below
            // 772. Example: m = 771 removes the two 772 suites; m = 772 with v = 12288 leaves only
            // those two.
            for (ab = aa.K() - 1; ab >= 0; ab--)
            {

                CipherSuite ad = (CipherSuite)aa.S(ab);
                if (ad.protocolVersion > m)
                {

                    aa.c(ab);
                    continue;
                }

                if (v == 12288)
                {

                    if (ad.protocolVersion < 772)
                    {

                        aa.c(ab);
                    }

                }

            }

            // Codes are copied from whatever remains. The array is empty when nothing passes, e.g.
            // when none of the names in the pattern is registered.
            System.Int32[] af = new System.Int32[aa.K()];
            for (ab = 0; ab < af.Length; ab++)
            {

                af[ab] = ((CipherSuite)aa.S(ab)).code;
            }

            return af;
        }
        /// <summary>
        /// Returns an independent, initialized copy of the registered suite for code d, or null
        /// when the code is not registered. Clone calls Initialize, so an unsupported cipher name
        /// throws here. The copy's protocol version is the 768 default.
        /// </summary>
        public static CipherSuite FindSuite(System.Int32 d)
        {
            CipherSuite m = (CipherSuite)CollectionHelper.A(suitesByCode, d);
            CipherSuite r;
            System.Boolean v = m == null;
            if (!v)
            {
                r = m.Clone();
            }
            else
            {
                r = null;
            }

            return r;
        }
        /// <summary>
        /// Scans the peer's codes d in their order and returns the first registered suite that
        /// passes, or null if none does. The result is the shared registered instance, not a copy.
        /// r is a name list or contains "*", aa lets export suites through, and v, m and ab steer
        /// the checks below.
        /// </summary>
        public static CipherSuite SelectBestSuite(System.Int32[] d, PemCertificate m, System.String r, System.Boolean v, System.Boolean aa, System.Boolean ab)
        {
            // A "*" anywhere in r turns off the name check completely.
            System.Boolean ac = r.IndexOf("*") >= 0;
            ObjectList2 ad = new ObjectList2();
            System.Int32 ae = 0;
            System.Boolean ah;
            while (ae < d.Length)
            {

                CipherSuite af = (CipherSuite)CollectionHelper.A(suitesByCode, d[ae]);
                ae++;
                if (af == null)
                {
                    continue;
                }

                // Export suites (IsDesBased) are skipped unless aa is true. Then, unless r
                // contains "*", the suite's upper-case name must appear in r.
                ah = aa || !af.IsDesBased();
                if (!ah)
                {
                    continue;
                }

                ah = ac || af.MatchesName(r);
                if (!ah)
                {
                    continue;
                }

                // An anonymous suite with v false is accepted at once. Every other suite needs a
                // non-null m and is skipped when m is null.
                ah = !af.IsDhAnonymous() ? true: v;
                if (!ah)
                {
                    ad.Add(af);
                }
                else
                {

                    ah = m == null;
                    if (!ah)
                    {

                        // With ab true, a suite whose protocol version is 772 is accepted without
                        // checking m further. Otherwise m.CO() decides: 1 accepts suites passing
                        // IsRsaKeyExchange, 2 accepts suites passing IsDhStaticKeyExchange, and
                        // any other value skips the suite.
                        ah = !ab || !(af.protocolVersion == 772);
                        if (!ah)
                        {

                            ad.Add(af);
                        }
                        else
                        {

                            ah = m.CO() != 1 || !af.IsRsaKeyExchange();
                            if (!ah)
                            {

                                ad.Add(af);
                            }
                            else
                            {

                                ah = m.CO() != 2 || !af.IsDhStaticKeyExchange();
                                if (!ah)
                                {

                                    ad.Add(af);
                                }

                            }

                        }

                    }

                }
            }

            // Only the first accepted entry is returned, so the peer's order decides and the other
            // collected entries do not affect the result.
            CipherSuite ag = null;
            ah = ad.K() > 0;
            if (ah)
            {

                ag = (CipherSuite)ad.S(0);
            }

            return ag;
        }
        public override System.String ToString()
        {
            // Appends to the name the code formatted by StringHelper.c, in parentheses after "0x".
            System.String d = (System.String) name + " (0x" + StringHelper.c((System.Int64) code, 2, false) + ")";
            return d;
        }
        /// <summary>
        /// Rebuilds the suite from its stored parameters with registration off, so the copy joins
        /// neither suitesByCode nor registeredSuites. It then runs Initialize so the copy has its
        /// own cipher and hash engine. Key, IV and MAC secrets are not carried over, and
        /// protocolVersion falls back to 768.
        /// </summary>
        public CipherSuite Clone()
        {
            CipherSuite d = new CipherSuite(name, code, keyExchange, hashAlgorithm, cipherName, keySize * 8, minimumVersion, trailerLength, false);
            d.Initialize();
            CipherSuite m = d;
            return m;
        }
        public HashEngine CreateHashEngine()
        {
            HashEngine d = CreateHashEngine(hashAlgorithm);
            return d;
        }
        /// <summary>
        /// Returns a new engine on each call for hash codes 1 to 4, and null for any other code,
        /// including 5.
        /// </summary>
        private static HashEngine CreateHashEngine(System.Int32 d)
        {
            HashEngine m;
            Int32 r = d;
            switch (r)
            {

                case 1:
                    m = new Md5Engine();
                    break;

                case 2:
                    m = new Sha1Engine();
                    break;

                case 3:
                    m = new Sha256Engine();
                    break;

                case 4:
                    m = new Sha384Engine();
                    break;

                default:
                    m = null;
                    break;

            }

            return m;
        }
        /// <summary>
        /// Linear, case-sensitive exact match on the stored name over registeredSuites. It returns
        /// the shared instance or null, and suites with codes above 0xffff cannot be found because
        /// they are not in that list.
        /// </summary>
        private static CipherSuite FindByName(System.String d)
        {
            System.Int32 m = 0;
            while (m < registeredSuites.K())
            {

                CipherSuite r = (CipherSuite)registeredSuites.S(m);
                System.Boolean aa = !d.Equals((System.Object) r.name);
                if (!aa)
                {
                    return r;
                }

                m++;
            }

            return null;
        }
        /// <summary>
        /// One-shot keyed hash: a fresh engine for hash code d is keyed with m and hashes r. It
        /// shares no state with any instance's hashEngine.
        /// </summary>
        public static System.Byte[] ComputeMacOnce(System.Int32 d, System.Byte[] m, System.Byte[] r)
        {
            HashEngine v = CreateHashEngine(d);
            v.SetKey(m);
            System.Byte[] aa = v.ComputeHash(r);
            System.Byte[] ab = aa;
            return ab;
        }
        /// <summary>
        /// Iterated keyed-hash expansion producing v bytes from key m and input r under hash code
        /// d. Each round's output feeds the next round and is also collected, until enough bytes
        /// exist or the round limit is reached.
        /// </summary>
        public static System.Byte[] ComputePHash(System.Int32 d, System.Byte[] m, System.Byte[] r, System.Int32 v)
        {
            HashEngine aa;
            System.Int32 ab;
            ByteBuffer ac;
            System.Byte[] ad;
            System.Int32 ae;
            ByteBuffer af;
            System.Byte[] ag, ai;
            try
            {

                aa = CreateHashEngine(d);
                ab = v;
                // ab becomes the larger of v and the engine's LF value divided by 8, and serves as
                // the round limit. A non-positive v is then replaced by ab, so v = 0 requests
                // exactly ab bytes.
                System.Boolean aj = (CryptoApi.LF(aa)) / 8 <= ab;
                if (!aj)
                {
                    ab = (CryptoApi.LF(aa)) / 8;
                }

                aj = v > 0;
                if (!aj)
                {
                    v = ab;
                }

                ac = new ByteBuffer();
                ad = new System.Byte[0];
                ae = 1;
                while (ae <= ab)
                {

                    // Each round uses a fresh engine keyed with m. It hashes a buffer built from
                    // the previous round's output ad (empty in round 1), then r, then the counter
                    // ae as one byte. Because of the 0xff mask, that byte wraps after 255. The
                    // output is added to ac, and the loop stops once ac.A() is no longer below v.
                    aa = CreateHashEngine(d);
                    aa.SetKey(m);
                    af = new ByteBuffer(ad);
                    af.i(r);
                    af.m((System.Byte)(ae & 0xff));
                    ag = aa.ComputeHash(af.E());
                    ac.i(ag);
                    aj = ac.A() < v;
                    if (!aj)
                    {

                        break;
                    }

                    // The round's output becomes the prefix for the next round, chaining each
                    // block to the one before it.
                    ad = ag;
                    ae++;
                }

                // ac.A(0, v) forms the returned bytes from the collected output, which can be
                // longer than v by part of a block.
                ai = ac.A(0, v);
            }
            catch (System.Exception ah)
            {
                // Any exception from engine creation, hashing or buffer work is rethrown wrapped
                // in CryptoWrapException, so callers see a single exception type.
                throw new CryptoWrapException(ah);
            }

            return ai;
        }
        /// <summary>
        /// Lays out the MAC input in this order: m as a 16-bit value, one byte holding v.Length +
        /// d.Length, the bytes of v then d, one byte holding r.Length, and then r. Example: m = 32
        /// with a 7-byte v, a 13-byte d and an empty r gives 2 + 1 + 20 + 1 + 0 = 24 bytes.
        /// </summary>
        public static System.Byte[] BuildMacInput(System.Byte[] d, System.Int32 m, System.Byte[] r, System.Byte[] v)
        {
            ByteWriter aa = new ByteWriter();
            aa.WriteUInt16(m);
            aa.WriteByte(v.Length + d.Length);
            aa.WriteBytes(v);
            aa.WriteBytes(d);
            aa.WriteByte(r.Length);
            aa.WriteBytes(r);
            System.Byte[] ab = aa.ToArray();
            return ab;
        }
        /// <summary>
        /// Argument order differs from BuildMacInput: r becomes its d, v becomes its r and ab
        /// becomes its v. The input is therefore aa, then ab followed by r under one combined
        /// length, then v with its own length. The same aa is written into the input and used as
        /// the output length of ComputePHash, keyed with m under hash code d.
        /// </summary>
        public static System.Byte[] ComputeTlsMac(System.Int32 d, System.Byte[] m, System.Byte[] r, System.Byte[] v, System.Int32 aa, System.Byte[] ab)
        {
            System.Byte[] ac = BuildMacInput(r, aa, v, ab);
            System.Byte[] ad = ComputePHash(d, m, ac, aa);
            return ad;
        }

        /// <summary>
        /// Fixes aa at the LF value of a fresh engine for hash code d divided by 8, the same
        /// calculation GetMacLength uses. That engine is created only to read this value.
        /// </summary>
        public static System.Byte[] ComputeRecordMac(System.Int32 d, System.Byte[] m, System.Byte[] r, System.Byte[] v, System.Byte[] aa)
        {
            System.Byte[] ab = ComputeTlsMac(d, m, r, v, (CryptoApi.LF(CreateHashEngine(d))) / 8, aa);
            return ab;
        }
    }
}
