/*
 * Wraps a STACH protobuf package parsed from JSON in either its column-organized or row-organized
 * form. StachType records which form, and StachData is the matching view. CreateFromJson tries the
 * column-organized Package first and tries the row-organized form only after a protobuf parse
 * error. Exactly one of Package and RowOrganizedPackage is set, depending on the constructor used.
 */
using BelreVo.LEO.CoiHook.Stach;
using BelreVo.Protobuf.Stach.V2;
using BelreVo.Utilities.Atlas;
using Google.Protobuf;
using System;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class StachPackage
    {
        public readonly StachType StachType;
        public readonly IStachData StachData;

        public readonly Package Package;            // Known if StachType == ColumnOrganized
        public readonly RowOrganizedPackage RowOrganizedPackage;    // Known if StachType == RowOrganized

        public StachPackage(Package package)
        {
            this.Package = package;

            this.StachType = StachType.ColumnOrganized;
            this.StachData = new StachData(package);
        }

        public StachPackage(RowOrganizedPackage rowPackage)
        {
            this.RowOrganizedPackage = rowPackage;

            this.StachType = StachType.RowOrganized;
            this.StachData = new RowBasedStachData(rowPackage);
        }

        public static StachPackage CreateFromJson(string json)
        {
            try
            {
                return new StachPackage(Package.Parser.ParseJson(json));
            }
            catch (InvalidProtocolBufferException originalException)
            {
                if (TryParseRowOrganized(json, out var rowPackage))
                {
                    return new StachPackage(rowPackage);
                }
                // Rethrows the column-organized parse error rather than the row-organized one,
                // which TryParseRowOrganized has already logged.
                throw originalException;
            }
        }

        static bool TryParseRowOrganized(string json, out RowOrganizedPackage rowPackage)
        {
            try
            {
                rowPackage = RowOrganizedPackage.Parser.ParseJson(json);
                Log.Debug("Parsed STACH JSON into row-organized package");
                return true;
            }
            catch (Exception ex)
            {
                Log.Error("Error parsing STACH JSON into row-organized package", ex);
                rowPackage = null;
                return false;
            }
        }
    }
}
