namespace BelreVo.TaskPane.Lib
{
    public enum SettingStoreType
    {
        /// <summary>
        /// GeneralRegistryStore is 0, the default.
        /// </summary>
        GeneralRegistryStore,
        ApplicationSpecificRegistryStore
    }
}
