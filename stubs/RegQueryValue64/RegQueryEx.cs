// Stands in for the maker's RegQueryValue64 library, which reads a value from the 64-bit view of HKLM: here the
// registry has one view, so it reads HKEY_LOCAL_MACHINE directly.
using Microsoft.Win32;

namespace RegQueryValue64
{
    public class RegQueryEx
    {
        /// <summary>The value as text, "" when the key or the value is missing.</summary>
        public string Get64LocalMachineRegSetting(string key, string value)
        {
            using (var k = Registry.LocalMachine.OpenSubKey(key))
            {
                var v = k?.GetValue(value);
                if (v is string[] many) return string.Join(" ", many);
                return v?.ToString() ?? "";
            }
        }
    }
}
