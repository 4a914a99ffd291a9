using System;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace ODataProvider
{
	/// <summary>An RSA engine other than the platform's (RsaCipher takes either).</summary>
	internal interface IRsaKeyCipher
	{
		void a();
		void ImportParameters(RSAParameters parameters);
		byte[] q(byte[] hash, string hashAlgorithm, bool pss, string mgfHashAlgorithm, int saltLength);
	}

	/// <summary>The crypto objects of the components: algorithms by name, hash results, integer bytes.</summary>
	internal static class CryptoFactory
	{
		/// <summary>The asymmetric algorithm of that name (rsa: the platform provider).</summary>
		public static AsymmetricAlgorithm CreateAsymmetric(string name)
		{
			if (string.Equals(name, "rsa", StringComparison.OrdinalIgnoreCase)) return new RSACryptoServiceProvider();
			AsymmetricAlgorithm algorithm = AsymmetricAlgorithm.Create(name);
			if (algorithm == null) throw new CryptographicException("Unknown algorithm " + name + ".");
			return algorithm;
		}

		/// <summary>The hash algorithm of that name.</summary>
		public static HashAlgorithm CreateHash(string name)
		{
			HashAlgorithm algorithm = HashAlgorithm.Create(name);
			if (algorithm == null) throw new CryptographicException("Unknown hash algorithm " + name + ".");
			return algorithm;
		}

		/// <summary>The keyed hash (HMAC) algorithm of that name.</summary>
		public static KeyedHashAlgorithm CreateKeyedHash(string name)
		{
			KeyedHashAlgorithm algorithm = KeyedHashAlgorithm.Create(name);
			if (algorithm == null) throw new CryptographicException("Unknown keyed hash algorithm " + name + ".");
			return algorithm;
		}

		/// <summary>Sets the key of the keyed hash.</summary>
		public static void SetKey(KeyedHashAlgorithm algorithm, byte[] key) { algorithm.Key = key; }

		/// <summary>The key size of the algorithm.</summary>
		public static int GetKeySize(AsymmetricAlgorithm algorithm) { return algorithm.KeySize; }

		/// <summary>The hash the algorithm computed, and its length.</summary>
		public static byte[] GetHash(HashAlgorithm hash) { return hash.Hash; }
		public static int GetHashLength(HashAlgorithm hash) { return hash.Hash.Length; }

		/// <summary>The integer as four bytes, most significant first.</summary>
		public static byte[] ToBigEndianBytes(int value) { return new byte[] { (byte)(value >> 24), (byte)(value >> 16), (byte)(value >> 8), (byte)value }; }
	}

	/// <summary>
	/// A certificate the components sign with: its store type (0 user, 1 machine, 2 PFX file, 3 PFX
	/// blob ...), store, store password and subject.
	/// </summary>
	internal sealed class Certificate
	{
		private int storeType;
		private byte[] storeData = new byte[0];
		private string storePassword = "";
		private string subject = "*";

		public Certificate() { }

		public Certificate(int storeType, string store, string storePassword, string subject)
		{
			this.storeType = storeType;
			this.storeData = System.Text.Encoding.UTF8.GetBytes(store ?? "");
			this.storePassword = storePassword ?? "";
			this.subject = subject ?? "*";
		}

		public void SetStoreType(int value) { this.storeType = value; }
		public void SetStoreData(byte[] value) { this.storeData = value ?? new byte[0]; }
		public void SetStorePassword(string value) { this.storePassword = value ?? ""; }
		public void SetSubject(string value) { this.subject = value ?? "*"; }

		/// <summary>The store data as a blob: base64 text decoded, else the bytes themselves.</summary>
		private byte[] Blob()
		{
			try { return Convert.FromBase64String(System.Text.Encoding.UTF8.GetString(this.storeData)); }
			catch (FormatException) { return this.storeData; }
		}

		/// <summary>The certificate with its private key: from a PFX file (2) or PFX blob (3), or from the user (0) or machine (1) store by subject.</summary>
		public X509Certificate2 Load()
		{
			switch (this.storeType)
			{
				case 2: return new X509Certificate2(System.Text.Encoding.UTF8.GetString(this.storeData), this.storePassword, X509KeyStorageFlags.Exportable);
				case 3: return new X509Certificate2(Blob(), this.storePassword, X509KeyStorageFlags.Exportable);
				case 0:
				case 1:
					X509Store store = new X509Store(System.Text.Encoding.UTF8.GetString(this.storeData), this.storeType == 0 ? StoreLocation.CurrentUser : StoreLocation.LocalMachine);
					store.Open(OpenFlags.ReadOnly);
					try
					{
						foreach (X509Certificate2 certificate in store.Certificates)
							if (this.subject == "*" || certificate.Subject.IndexOf(this.subject, StringComparison.OrdinalIgnoreCase) >= 0) return certificate;
					}
					finally { store.Close(); }
					throw new CryptographicException("No certificate matches the subject " + this.subject + ".");
			}
			throw new CryptographicException("The certificate store type " + this.storeType + " is not supported.");
		}
	}

	/// <summary>The RSA key of a certificate.</summary>
	internal static class RsaKeyTools
	{
		/// <summary>The RSA parameters of the certificate (with the private ones when asked).</summary>
		public static object Y(Certificate certificate, bool includePrivate)
		{
			X509Certificate2 loaded = certificate.Load();
			RSA rsa = includePrivate ? (RSA)loaded.PrivateKey : (RSA)loaded.PublicKey.Key;
			return rsa.ExportParameters(includePrivate);
		}

		/// <summary>Drops the leading zero bytes of the modulus and exponent, as the platform provider wants them.</summary>
		public static void kT(ref RSAParameters parameters)
		{
			parameters.Modulus = Trim(parameters.Modulus);
			parameters.Exponent = Trim(parameters.Exponent);
		}

		private static byte[] Trim(byte[] value)
		{
			if (value == null) return null;
			int start = 0;
			while (start < value.Length - 1 && value[start] == 0) start++;
			if (start == 0) return value;
			byte[] trimmed = new byte[value.Length - start];
			Array.Copy(value, start, trimmed, 0, trimmed.Length);
			return trimmed;
		}
	}

	/// <summary>The base of the key holders.</summary>
	internal abstract class KeyParameterBase
	{
		public abstract object Clone();
	}

	/// <summary>A SHA-3 engine and its version (the framework has none, so the SHA-3 algorithms are refused).</summary>
	internal interface ISha3Configurable
	{
		void r(int version);
	}

	/// <summary>The owner of a processor that takes its messages and progress.</summary>
	internal interface IOperationProgress
	{
		void HH(int code, string message);
		void HQ(long processed, int percent);
	}
}
