/*
 * Resolves .NET types by name from specific assemblies so that callers such as Factory can create
 * instances without referencing those assemblies directly. Each subclass fixes a type name and an
 * AssemblyInfoBase that describes the assembly. GetTypeInfo delegates to GetDotNetType, which
 * loads the assembly through AssemblyInfoBase.GetAssembly and then looks up the type. Every
 * failure is logged and returns null instead of throwing, so callers must check the result.
 */
using EvtaTra.Utilities;

using System;
using System.Linq;

namespace DMFactory
{
    public class TypeInfoBase
    {
        /// <summary>
        /// Supplies the assembly to search; if it is null, GetDotNetType logs an error and returns
        /// null.
        /// </summary>
        protected readonly AssemblyInfoBase _dotNetTypeInfo;
        protected readonly string _vb6ProgId = "";
        protected readonly string _dotNetTypeName = "";

        public TypeInfoBase(string vb6ProgId, string dotNetTypeName, AssemblyInfoBase assemblyInfo)
        {
            _vb6ProgId = vb6ProgId;
            _dotNetTypeName = dotNetTypeName;
            _dotNetTypeInfo = assemblyInfo;
        }

        public Type GetTypeInfo()
        {
            // Always use .NET 
            return GetDotNetType();
        }

        /// <summary>
        /// The checks run in order: type name, assembly info, assembly load, then type lookup, so
        /// each later step can rely on the earlier values being set.
        /// </summary>
        protected virtual Type GetDotNetType()
        {
            Type ret = null;
            if (string.IsNullOrEmpty(_dotNetTypeName))
            {
                Logger.LogError(
                    $"Cannot load type info when .NET type name is not set."
                );
                return null;
            }
            if (_dotNetTypeInfo == null)
            {
                Logger.LogError(
                    $"Cannot load type info when .NET assembly info is not set."
                );
                return null;
            }
            // GetAssembly logs its own errors and returns null on failure. The version in its load
            // string is this executing assembly's version, so the target assembly must carry the
            // same version number.
            System.Reflection.Assembly asm = _dotNetTypeInfo.GetAssembly();
            if (asm == null)
            {
                // Error should already be logged.
                return null;
            }
            try
            {
                // Assembly.GetType with only a name returns null instead of throwing when no type
                // matches, so the null check below handles that case and the catch handles other
                // errors.
                ret = asm.GetType(_dotNetTypeName);
                if (ret == null)
                {
                    Logger.LogError(
                        $"Failed to get type {_dotNetTypeName} from assembly {_dotNetTypeInfo.GetAssemblyInfoString()} even though aseembly is loaded."
                    );
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(
                    $"Failed to get type {_dotNetTypeName} from assembly {_dotNetTypeInfo.GetAssemblyInfoString()} even though aseembly is loaded.",
                    ex
                );
            }
            return ret;
        }
    }

    public class VBLibPublicTypeInfo : TypeInfoBase
    {
        /// <summary>
        /// Builds a load string such as "DMVBLibB_NET, Version=&lt;this assembly's version&gt;,
        /// Culture=neutral, PublicKeyToken=…" and looks up DMVBLibB.iVBLibPublic in that assembly.
        /// </summary>
        public VBLibPublicTypeInfo() : base("DMVBLibB.iVBLibPublic", "DMVBLibB.iVBLibPublic", new DMVBLibBAssemblyInfo()) { }
    }

    public class XLLibPublicTypeInfo : TypeInfoBase
    {
        /// <summary>
        /// The .NET name differs from the first argument here, so the lookup searches DMXLLibB_NET
        /// for GaldaTro.iXLLibPublic.
        /// </summary>
        public XLLibPublicTypeInfo() : base("DMXLLibB.iXLLibPublic", "GaldaTro.iXLLibPublic", new DMXLLibBAssemblyInfo()) { }
    }

    public class DMCoiLibTypeInfo : TypeInfoBase
    {
        public DMCoiLibTypeInfo() : base("DMCoiCom.DMCoiLib", "DMCoiCom.DMCoiLib", new DMCoiComAssemblyInfo()) { }
    }

    public class RensaLorDispatcherTypeInfo : TypeInfoBase
    {
        public RensaLorDispatcherTypeInfo() : base("DMCOMOffice.iCOMOffice", "RensaLor.Dispatcher", new RensaLorAssemblyInfo()) { }
    }

    public class DMLinkLibBLinkedPartTypeInfo : TypeInfoBase
    {
        public DMLinkLibBLinkedPartTypeInfo() : base("DMLinkLibB.iLinkedPart", "DMLinkLibB.iLinkedPart", new DMLinkLibBAssemblyInfo()) { }
    }

    public class BelroRenLinkInfoTypeInfo : TypeInfoBase
    {
        public BelroRenLinkInfoTypeInfo() : base("BelroRen.cLinkInfo", "BelroRen.cLinkInfo", new BelroRenAssemblyInfo()) { }
    }

    public class BelroRenLinkedItemXLTypeInfo : TypeInfoBase
    {
        public BelroRenLinkedItemXLTypeInfo() : base("BelroRen.iLinkedItemXL", "BelroRen.iLinkedItemXL", new BelroRenAssemblyInfo()) { }
    }

    public class DMLinkLibBSourceTypeInfo : TypeInfoBase
    {
        public DMLinkLibBSourceTypeInfo() : base("DMLinkLibB.iSource", "DMLinkLibB.iSource", new DMLinkLibBAssemblyInfo()) { }
    }

    public class DMPresLinkPPTDispatcherTypeInfo : TypeInfoBase
    {
        public DMPresLinkPPTDispatcherTypeInfo() : base("DMPresLinkPPT.iGlobal", "DMPresLinkPPT.iGlobalExternal", new DMPresLinkPPTDispatcherAssemblyInfo()) { }
    }

    public class LanteRenDispatcherTypeInfo : TypeInfoBase
    {
        public LanteRenDispatcherTypeInfo() : base("LanteRen_NET.iGlobal", "LanteRen.iGlobal", new LanteRenDispatcherAssemblyInfo()) { }
    }
}
