/*
 * Stores text in a char buffer whose size is set at construction. Short values are padded with
 * spaces and long ones are cut, so Value keeps the buffer's length.
 */
namespace EvtaTra.Models
{
    public struct FixedLengthString
    {
        /// <summary>
        /// Copies of the struct share this array, so a write through one copy shows up in the
        /// others.
        /// </summary>
        private readonly char[] _data;

        public FixedLengthString(int length)
        {
            _data = new char[length];
        }

        public string Value
        {
            get => new string(_data);
            set
            {
                // Null or empty input fills the buffer with spaces; for length 4, Value becomes
                // four spaces.
                if (string.IsNullOrEmpty(value))
                {
                    for (int i = 0; i < _data.Length; i++)
                    {
                        _data[i] = ' ';
                    }
                    return;
                }

                // Longer input keeps only its first buffer-length characters; for length 3,
                // "abcdef" gives "abc".
                if (value.Length > _data.Length)
                {
                    for (int j = 0; j < _data.Length; j++)
                    {
                        _data[j] = value[j];
                    }
					return;
				}

                // Shorter input is copied and then padded; for length 5, "ab" gives "ab   ".
                if (value.Length <= _data.Length)
                {
                    for (int j = 0; j < value.Length; j++)
                    {
                        _data[j] = value[j];
                    }

                    for (int i = value.Length; i < _data.Length; i++)
                    {
                        _data[i] = ' ';
                    }
                }
            }
        }
    }
}
