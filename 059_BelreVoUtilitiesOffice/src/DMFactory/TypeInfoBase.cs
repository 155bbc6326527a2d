/*
 * Holds a ProgID, a .NET type name and an assembly descriptor, and resolves the named type from
 * that assembly by reflection. GetTypeInfo only delegates to the virtual GetDotNetType, so derived
 * classes can replace the lookup while callers keep one entry point. XLLibPublicTypeInfo fills
 * these fields for the type that Factory late-binds.
 */
using System;
using System.Windows;
using BelreVo.Interop.AtlasResourceHelper;

namespace BelreVo.Utilities.Office.DMFactory
{
    public class TypeInfoBase
    {
        #region Member variables

        protected readonly AssemblyInfoBase _dotNetTypeInfo;
        protected readonly string _vb6ProgId = "";
        protected readonly string _dotNetTypeName = "";

        #endregion  // Member variables

        public TypeInfoBase(string vb6ProgId, string dotNetTypeName, AssemblyInfoBase assemblyInfo)
        {
            _vb6ProgId = vb6ProgId;
            _dotNetTypeName = dotNetTypeName;
            _dotNetTypeInfo = assemblyInfo;
        }

        public Type GetTypeInfo()
        {
            return GetDotNetType();
        }

        /// <summary>
        /// Gets the type info for the DLL.
        /// </summary>
        /// <remarks>
        /// This method is virtual and can be overridden in derived
        /// classes that need special handling to get the type object.
        /// </remarks>
        protected virtual Type GetDotNetType()
        {
            // Returns null with a logged cause when the name or assembly info is missing, when the
            // type is absent, or when the lookup throws. A null assembly from GetAssembly returns
            // null without a log here.
            Type dllTypeInfo = null;
            if ( string.IsNullOrEmpty( _dotNetTypeName ) )
            {
                OfficeLogger.Error(string.Format("Cannot load type info when .NET type name is not set.", Array.Empty<object>()));
                return null;
            }
            if ( _dotNetTypeInfo == null )
            {
                OfficeLogger.Error(string.Format("Cannot load type info when .NET assembly info is not set.", Array.Empty<object>()));
                return null;
            }

            var assemblyInfo = _dotNetTypeInfo.GetAssembly();
            if ( assemblyInfo == null )
            {
                return null;
            }

            try
            {
                // Assembly.GetType with only a name returns null instead of throwing for an
                // unknown type, and that case is logged below.
                dllTypeInfo = assemblyInfo.GetType( _dotNetTypeName );
                if ( dllTypeInfo == null )
                {
                    OfficeLogger.Error(string.Format("Failed to get type {0} from assembly {1} even though aseembly is loaded.", _dotNetTypeName, _dotNetTypeInfo.GetAssemblyInfoString()));
                }
            }
            catch ( Exception ex )
            {
                OfficeLogger.Error(string.Format("Failed to get type {0} from assembly {1} even though aseembly is loaded.", _dotNetTypeName, _dotNetTypeInfo.GetAssemblyInfoString()), ex);
            }
            return dllTypeInfo;
        }
    }
}
