/*
 * Deletes one named value from a registry key given at construction; it never closes or disposes
 * that key.
 */
using Microsoft.Win32;

namespace ZalleVia
{
    public class RegKeyDeleter : IRegKeyDeleter
    {
        private RegistryKey _key;
        private string _value;

        public RegKeyDeleter(RegistryKey key, string value)
        {
            _key = key;
            _value = value;
        }

        public void DeleteValue()
        {
            _key.DeleteValue(_value);
        }
    }
}
