// Stand-in for the warehouse program's data library: the namespace Telbebex.Common (the database
// access types, the licence helpers Crypto and Licensing, and the decryption of configuration values).
// Crypto encrypts for real (AES with the stand-in's own fixed key); Licensing accepts no number.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Telbebex.Common
{
	/// <summary>
	/// Database engine named by the warehouse program's App.config. The spellings differ between
	/// the parts; members that mean the same engine share a value.
	/// </summary>
	public enum TDBAccessType
	{
		Access = 0, FoxPro = 0, FileMDB = 0, MsAccess = 0,
		SQLServer = 1, Mssql = 1, SQL = 1,
		SQLNetwAuthentif = 2, AzureSQL = 2,
		SQLLocallyInstalled = 3,
		Oracle = 4,
		MySQL = 5, Mysql = 5, MySQLServer = 5, MsMyAccess = 5,
		Postgre = 6,
		Sybase = 7
	}

	/// <summary>
	/// Symmetric encryption of short texts (AES-256, fixed key, random IV, Base64 text).
	/// </summary>
	public static partial class Crypto
	{
		private static readonly byte[] key = new Rfc2898DeriveBytes("Telbebex stand-in key", Encoding.ASCII.GetBytes("stand-in salt"), 1000).GetBytes(32);

		public static string EncryptText(string text)
		{
			using (Aes aes = Aes.Create())
			{
				aes.Key = key;
				aes.GenerateIV();
				byte[] plain = Encoding.UTF8.GetBytes(text ?? "");
				using (ICryptoTransform enc = aes.CreateEncryptor())
				{
					byte[] cipher = enc.TransformFinalBlock(plain, 0, plain.Length);
					byte[] result = new byte[aes.IV.Length + cipher.Length];
					Buffer.BlockCopy(aes.IV, 0, result, 0, aes.IV.Length);
					Buffer.BlockCopy(cipher, 0, result, aes.IV.Length, cipher.Length);
					return Convert.ToBase64String(result);
				}
			}
		}

		/// <summary>
		/// Decrypts a text made by EncryptText; returns "Bad Data" when it cannot.
		/// </summary>
		public static string DecryptText(string text)
		{
			try
			{
				byte[] data = Convert.FromBase64String(text);
				using (Aes aes = Aes.Create())
				{
					aes.Key = key;
					byte[] iv = new byte[16];
					Buffer.BlockCopy(data, 0, iv, 0, 16);
					aes.IV = iv;
					using (ICryptoTransform dec = aes.CreateDecryptor())
						return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 16, data.Length - 16));
				}
			}
			catch
			{
				return "Bad Data";
			}
		}
	}

	/// <summary>
	/// Licence numbers. The stand-in accepts none: CheckNumber never gives back the serial,
	/// bLogSqr leaves its value as it is, Extended is false.
	/// </summary>
	public partial class Licensing
	{
		public bool Extended
		{
			get { return false; }
		}

		/// <summary>
		/// 25-digit serial derived from the user id.
		/// </summary>
		public string GenTN(string userId)
		{
			byte[] hash;
			using (SHA256 sha = SHA256.Create())
				hash = sha.ComputeHash(Encoding.UTF8.GetBytes(userId ?? ""));
			StringBuilder sb = new StringBuilder(25);
			for (int i = 0; sb.Length < 25; i++)
				sb.Append((hash[i % hash.Length] + i) % 10);
			return sb.ToString();
		}

		public string CheckNumber(string key, string serial, bool update)
		{
			return CheckNumber(key, serial);
		}

		public string CheckNumber(string key, string serial)
		{
			return "Invalid:" + serial;
		}

		public string ExtractUserID(string key, string serial)
		{
			return "";
		}

		public void bLogSqr(string key, ref string value)
		{
		}
	}

	/// <summary>
	/// Values kept encrypted in configuration files.
	/// </summary>
	public static partial class Encryption
	{
		public static string DecryptConfigurationValue(string value)
		{
			return Crypto.DecryptText(value);
		}
	}
}

namespace Telbebex.CommonLibrary
{
	/// <summary>
	/// The parts import this namespace (GlobalData.cs, StringListEditor.cs) but use none of its members;
	/// this type only makes the namespace exist.
	/// </summary>
	public static partial class CommonLibraryNamespace
	{
	}
}
