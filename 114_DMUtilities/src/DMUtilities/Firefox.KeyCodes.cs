namespace Firefox
{
    /// <summary>
    /// Virtual-key codes of the keys that SendInput sends with the extended-key flag.
    /// </summary>
    public static class KeyCodes
    {
        public static class SendInputKeyCodes
        {
            public const short PageUp = 0x21;
            public const short PageDown = 0x22;
            public const short End = 0x23;
            public const short Home = 0x24;
            public const short LeftArrow = 0x25;
            public const short UpArrow = 0x26;
            public const short RightArrow = 0x27;
            public const short DownArrow = 0x28;
            public const short Insert = 0x2D;
            public const short Delete = 0x2E;
        }
    }
}
