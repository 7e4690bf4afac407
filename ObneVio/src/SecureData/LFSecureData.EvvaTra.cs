using System;
using System.Text;

namespace ObneVio.SecureData
{
  class LFSecureData
  {
    private const string m_strKey = "<encryption-key>";
    private LFSecureData() { }

    /// <summary>
    /// Encrypt string passed and return encrypted text
    /// </summary>
    /// <param name="strPlainText">
    /// The string to be encrypted
    /// </param>
    public static string Encrypt(string strPlainText)
    {
      StringBuilder sbEncrypted = new StringBuilder("");
      string strFormat = "{0:D3}";
      int keyLength = m_strKey.Length;
      int intCurCharVal;
      for (int i = 0; i < strPlainText.Length; i++)
      {
        intCurCharVal = strPlainText[i] ^ m_strKey[i % keyLength];
        if (intCurCharVal < 1000)
        {
          sbEncrypted.AppendFormat(strFormat, intCurCharVal);
        }
        else
        {
          throw new ArgumentOutOfRangeException(
            "Character can't be encrypted: " + strPlainText[i] + 
            " Position: " + i);
        }
      }

      return sbEncrypted.ToString();
    }

    /// <summary>
    /// Decrypt string passed and return plain text
    /// </summary>
    /// <param name="strEncrypted">
    /// The string to be decrypted
    /// </param>
    public static string Decrypt(string strEncrypted)
    {
      int intLength = strEncrypted.Length/3;
      StringBuilder sbDecrypted = new StringBuilder("");
      int keyLength = m_strKey.Length;
      char chCurCharVal;
      for (int i = 0; i < intLength; i++)
      {
        chCurCharVal = (char) ((strEncrypted[i * 3] - 48) * 100 + 
          (strEncrypted[i * 3 + 1] - 48) * 10 + 
          strEncrypted[i * 3 + 2] - 48);
        sbDecrypted.Append((char) (chCurCharVal ^ (m_strKey[i % keyLength])));
      }

      return sbDecrypted.ToString();
    }
  }
}
