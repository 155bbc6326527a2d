namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    // indicator used to check if need to do freq convert
    internal enum ConvertBetweenFSAndBucketed {
        /// <summary>
        /// There is no neutral member, so an unset value reads as FS_BUCKETED.
        /// </summary>
        FS_BUCKETED,
        BUCKETED_FS
    }
}
