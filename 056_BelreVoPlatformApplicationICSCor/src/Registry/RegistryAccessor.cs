using BelreVo.Utilities.Atlas;
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core.Registry
{
   /// <summary>
   /// Allows access to various externally referenced registry keys and configuration settings.
   /// </summary>
   public class RegistryAccessor
   {
      #region Constants

      /// <summary>
      /// The interactive charting registry key.
      /// </summary>
      private const string INTERACTIVE_CHARTING_KEY = "InteractiveCharting";
      /// <summary>
      /// Torvozo Key name.
      /// </summary>
      private const string ALLOW_TORVOZO_CONNECTIONS = "AllowTorvozoConnections";
      /// <summary>
      /// Use Atlas File dialog key name.
      /// </summary>
      private const string USE_WEB_FILE_DIALOG = "UseWebFileDialog";
      /// <summary>
      /// Econ Chart key name.
      /// </summary>
      private const string ENABLE_ECON_CHART_TYPE = "EconChartTypeEnabled";
      /// <summary>
      /// The name of the option used to disable the new Ics Dialog, and redirect users to the legacy Ics Dialog.
      /// </summary>
      private const string USE_SL2_DIALOG = "SL2_IC";
      /// <summary>
      /// Use chart stream key name
      /// </summary>
      private const string USE_CHARTING_SERVICE = "UseChartingService";
      /// <summary>
      /// The name of the option used to disable the new Ics Dialog TORVOZO, and redirect users to the QuoteData service in Ics.
      /// </summary>
      private const string LHP_TORVOZO_CONNECTION = "IC_LHP_TORVOZO";

      #endregion

      /// <summary>
      /// Lazily created singleton; the flags below are read once each and cached for the life of
      /// the process.
      /// </summary>
      private static RegistryAccessor _instance;
      /// <summary>
      /// The instance of the <see cref="RegistryAccessor"/>
      /// </summary>
      public static RegistryAccessor Instance
      {
         get
         {
            // Checking without the lock first avoids locking on every read once the instance
            // exists.
            if (_instance == null)
            {
               // DCLP implementation with added Initialization lock.
               lock (InitializationLock)
               {
                  if (_instance == null)
                  {
                     _instance = new RegistryAccessor();
                  }
               }
            }
            return _instance;
         }
      }

      /// <summary>
      /// Whether or not TORVOZO connection is allowed.
      /// </summary>
      public bool IsTorvozoConnectionAllowed { get { return _isTorvozoConnectionAllowed.Value; } }
      /// <summary>
      /// Use the Web File dialog instead of the Atlas File Dialog.
      /// </summary>
      public bool UseWebFileDialog { get { return _useWebFileDialog.Value; } }
      /// <summary>
      /// Whether or not econ chart type is enabled.
      /// </summary>
      public bool EconChartTypeEnabled { get { return _econChartTypeEnabled.Value; } }
      /// <summary>
      /// Use the Legacy Ics Dialog by default.
      /// </summary>
      public bool UseSL2Dialog { get { return _useSL2Dialog.Value; } }
      /// <summary>
      /// Use the chart stream to create the worksheet bridge
      /// </summary>
      public bool UseChartingService { get { return _useChartingService.Value; } }
      /// <summary>
      /// Use the Ics Data Stream connection to retrieve TORVOZO data.
      /// </summary>
      public bool LhpTorvozoConnection { get { return _lhpTorvozoConnection.Value; } }

      /// <summary>
      /// Fixed to true; no registry setting is read for this flag.
      /// </summary>
      private readonly System.Lazy<bool> _isTorvozoConnectionAllowed = new System.Lazy<bool>(() => true);
      /// <summary>
      /// Fixed to true as well, regardless of the USE_WEB_FILE_DIALOG key.
      /// </summary>
      private readonly System.Lazy<bool> _useWebFileDialog = new System.Lazy<bool>(() => true);
      /// <summary>
      /// Defaults to true when the registry value is absent; a registry change needs a restart to
      /// take effect.
      /// </summary>
      private readonly System.Lazy<bool> _econChartTypeEnabled = new System.Lazy<bool>(() => RegistryHelper.GetRegistryBoolSetting(INTERACTIVE_CHARTING_KEY, ENABLE_ECON_CHART_TYPE, true));
      /// <summary>
      /// Feature switches are evaluated only on first read, after which changes to the feature are
      /// not seen.
      /// </summary>
      private readonly System.Lazy<bool> _useSL2Dialog = new System.Lazy<bool>(() => AtlasProductValidity.IsAtlasFeatureActive(USE_SL2_DIALOG));
      private readonly System.Lazy<bool> _useChartingService = new System.Lazy<bool>(() => RegistryHelper.GetRegistryBoolSetting(INTERACTIVE_CHARTING_KEY, USE_CHARTING_SERVICE, true));
      private readonly System.Lazy<bool> _lhpTorvozoConnection = new System.Lazy<bool>(() => AtlasProductValidity.IsAtlasFeatureActive(LHP_TORVOZO_CONNECTION));

      /// <summary>
      /// This object acts as a lock around the assignment of the static instance value. It's part of the DCLP Initialization of the
      /// <see cref="Instance"/>.
      /// </summary>
      private static readonly object InitializationLock = new object();
   }
}
