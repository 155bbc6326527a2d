/*
 * Three choices: Valid, Invalid, or both as ValidAndInvalid.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    public enum CacheTypeEnum {
        Valid,
        Invalid,
        ValidAndInvalid
    }
}
