namespace BelreVo.TaskPane.Lib
{
    public enum SettingStoreType
    {
        /// <summary>
        /// GeneralRegistryStore is 0, the default.
        /// </summary>
        GeneralRegistryStore,
        ApplicationSpecificRegistryStore,
        // The detail pane's name of the store under BelreVo's own key.
        BelreVo = GeneralRegistryStore
    }
}
