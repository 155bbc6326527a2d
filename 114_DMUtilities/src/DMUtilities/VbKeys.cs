namespace DMUtilities
{
    /// <summary>
    /// Virtual-key codes that the add-ins read and press by name.
    /// </summary>
    public static class VbKeys
    {
        public const short VK_NUMLOCK = 0x90;
    }
}
