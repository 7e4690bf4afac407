/*
 * Encodes text by XOR-ing each character with the key character at the same index modulo the key
 * length and writing each result as three decimal digits. Decrypt reads the digits back three at a
 * time and applies the same XOR, so a string decodes only with the key that encoded it.
 */
using System;
using System.Text;

namespace ObneVio.SecureData
{
	internal class LFSecureData
	{
		//If this key is lost, there's no way to retrieve data.
		private const string m_strKey = "<encryption-key>";

		private LFSecureData()
		{
		}
	
		public static string Encrypt(string strPlainText)
		{
			StringBuilder encryptText = new StringBuilder("");
			string convToString = "{0:D3}";

			int keyLen = m_strKey.Length;
	
			for(int i=0;i<strPlainText.Length;i++)
			{
						
				int byteCipher = strPlainText[i] ^ m_strKey[i % keyLen];
				// A result of 1000 or more would need four digits and break the fixed three-digit
				// groups, so the call throws instead; a result of 65 is written as "065".
				if(byteCipher < 1000)
					encryptText.AppendFormat(convToString,byteCipher);
				else
					throw new ArgumentOutOfRangeException("Character can't be encrypted: " + strPlainText[i] + " Position: " + i);
			}
			return encryptText.ToString();
		}

		public static string Decrypt(string strEncrypted)
		{
			int encryptLen = strEncrypted.Length / 3;
			StringBuilder decryptText = new StringBuilder("");

			int keyLen = m_strKey.Length;
	
			for(int i=0;i<encryptLen;i++)
			{
				char decryptByte = (char)(  (strEncrypted[i*3] - '0') *100
															+ (strEncrypted[i*3+1] - '0') *10 
															+ (strEncrypted[i*3+2] - '0') );
				decryptText.Append((char)(decryptByte ^ m_strKey[i % keyLen]));
			}
			return decryptText.ToString();
		}
	}
}
