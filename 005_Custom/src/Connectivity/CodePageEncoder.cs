namespace Connectivity
{
    using System.Collections.Generic;
    using System.Text;
    using Custom.GarraTo.PrinterCodePages;

    /// <summary>
    /// Turns text into the bytes of the printer's code page. The selected page is held as one
    /// CodePageEntry per character (the character as index, its byte as code).
    /// </summary>
    internal static class CodePageEncoder
    {
        /// <summary>
        /// One code-page entry: character index and its byte.
        /// </summary>
        internal sealed class PageState
        {
            internal int Index;
            internal byte Code;
        }

        /// <summary>
        /// Frames are built (and encoded) even before a link opens, so the standard page is set
        /// from the start.
        /// </summary>
        private static Dictionary<int, CodePageEntry> page = Load(EncodingTypeEnum.Standard);

        public static void SelectCodePage(EncodingTypeEnum encodingType)
        {
            page = Load(encodingType);
        }

        private static int CodePageOf(EncodingTypeEnum encodingType)
        {
            switch (encodingType)
            {
                case EncodingTypeEnum.EstEurope: return 852;
                case EncodingTypeEnum.CP866: return 866;
                case EncodingTypeEnum.CP1250: return 1250;
                case EncodingTypeEnum.CP1252: return 1252;
                case EncodingTypeEnum.CP1253: return 1253;
                case EncodingTypeEnum.CP9999: return 850;
                case EncodingTypeEnum.InterPoint_82_TCPIP__LATIN_5_Multilingual: return 28599;
                default: return 437;
            }
        }

        private static Dictionary<int, CodePageEntry> Load(EncodingTypeEnum encodingType)
        {
            Encoding encoding = Encoding.GetEncoding(CodePageOf(encodingType));
            Dictionary<int, CodePageEntry> entries = new Dictionary<int, CodePageEntry>();

            // From the top down, so where two bytes read as the same character the lower one wins.
            for (int b = 255; b >= 0; b--)
            {
                char c = encoding.GetChars(new[] { (byte)b })[0];
                entries[c] = new CodePageEntry(c, (byte)b);
            }
            return entries;
        }

        /// <summary>
        /// A character the page lacks becomes '?'.
        /// </summary>
        public static int EncodeChar(char c)
        {
            CodePageEntry entry;
            return page.TryGetValue(c, out entry) ? entry.GetCode() : '?';
        }

        public static byte[] EncodeString(string text)
        {
            byte[] bytes = new byte[text.Length];
            for (int i = 0; i < text.Length; i++)
                bytes[i] = (byte)EncodeChar(text[i]);
            return bytes;
        }
    }
}
