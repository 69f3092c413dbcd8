using System;
using System.Text;

namespace SELLETO_Suite_Common
{
    /// <summary>Text helpers the schedule settings use.</summary>
    public static class Utilities
    {
        /// <summary>The text's UTF-8 bytes in Base64, for example "Daily" gives "RGFpbHk=".</summary>
        public static string Base64Encode(string plainText)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(plainText));
        }
    }
}
