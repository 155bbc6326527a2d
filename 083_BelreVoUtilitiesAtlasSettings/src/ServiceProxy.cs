/*
 * WCF client for IAtlasSettingsServer bound to the named-pipe endpoint address in
 * SettingsConstants. Each instance builds its own binding with a larger message limit and a longer
 * send timeout.
 */
using System.ServiceModel;
using System.ServiceModel.Description;
using System;

namespace BelreVo.Utilities.Atlas.Settings
{
    public class ServiceProxy : ClientBase<IAtlasSettingsServer>
    {
        /// <summary>
        /// 104857600 is 100 × 1024 × 1024 bytes. It becomes the largest message the binding will
        /// accept.
        /// </summary>
        private const long BiggerThanDefaultMessageSize = 104857600;  // 100 MB

        public ServiceProxy() :
            base(
            new ServiceEndpoint(
                    ContractDescription.GetContract(typeof (IAtlasSettingsServer)), 
                    GetNewNamedPipeBinding(), 
                    new EndpointAddress(SettingsConstants.AtlasSettingsServiceEndpoint)))
        {
        }

        /// <summary>
        /// Exposes the protected ClientBase Channel, so static callers such as SettingsAction and
        /// Status can invoke server operations.
        /// </summary>
        public IAtlasSettingsServer MyChannel
        {
            get
            {
                return Channel;
            }
        }

        private static NetNamedPipeBinding GetNewNamedPipeBinding()
        {
            // The ten-minute SendTimeout gives long server calls that much time before the binding
            // reports a timeout.
            return new NetNamedPipeBinding
            {
                MaxReceivedMessageSize = BiggerThanDefaultMessageSize,
                SendTimeout = new TimeSpan(0, 10, 0)
            };
        }
    }

}
