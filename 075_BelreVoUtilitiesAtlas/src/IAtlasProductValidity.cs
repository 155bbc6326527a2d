/*
 * Declares a check of whether a named feature is active, with an overload that also takes a flag.
 */
namespace BelreVo.Utilities.Atlas
{
	public interface IAtlasProductValidity
	{
		bool IsAtlasFeatureActive(string atlasFeature);
		bool IsAtlasFeatureActive(string atlasFeature, bool forceNewValue);
	}
}
