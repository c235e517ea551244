// Stand-in for the maker's rbsstamina library (Stamin32): the CRC-16 and hex helpers that
// GenerateStoreName uses to build store names, and the store status codes of the catalogue.
namespace rbsstamina
{
    public class usdfunc
    {
        /// <summary>CRC-16 (CCITT, polynomial 0x1021, start 0xFFFF) of the string's UTF-16 code units.</summary>
        public static int DxCRC16CStr(string s)
        {
            int crc = 0xFFFF;
            foreach (char c in s ?? "")
            {
                crc ^= (c & 0xFFFF) << 8;
                for (int i = 0; i < 8; i++)
                    crc = (crc & 0x8000) != 0 ? ((crc << 1) ^ 0x1021) & 0xFFFF : (crc << 1) & 0xFFFF;
            }
            return crc;
        }

        /// <summary>The value as eight upper-case hex digits, the width of a store name's CRC field, e.g. 0x2F gives "0000002F".</summary>
        public static string DxHexStr(int value)
        {
            return value.ToString("X8");
        }
    }

    public class StaminaClient
    {
        /// <summary>Status of a catalogue row's store.</summary>
        public enum STORE_STATUS { STORE_NEW = 0, STORE_NEW_TEMP = 1, STORE_PREPARED = 2, STORE_TRANSFERRED = 3 }
    }
}
