/*
 * Supplies one process-wide manager through a Lazy instance. That manager hands out a single
 * IdResolutionDao, created on the first request. The constructor is public, so any separately
 * constructed manager creates its own DAO.
 */
using System;
using BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.SessionManager
{
    internal sealed class IdResolutionDaoSessionManager
    {
        private static readonly Lazy<IdResolutionDaoSessionManager> InstanceLazy
            = new Lazy<IdResolutionDaoSessionManager>(() =>
            {
                return new IdResolutionDaoSessionManager();
            });

        private readonly object _lockObject = new object();
        private volatile IdResolutionDao _dao;

        public static IdResolutionDaoSessionManager Instance
        {
            get
            {
                return InstanceLazy.Value;
            }
        }

        public IdResolutionDaoSessionManager()
        {
        }

        /// <summary>
        /// The first check skips the lock once the DAO exists. The second check, inside the lock,
        /// lets only one of several concurrent first callers create it. The field is volatile, so a
        /// thread that passes the outer check sees the assigned instance.
        /// </summary>
        private IdResolutionDao GetOrInitializeDao()
        {
            if (_dao == null)
            {
                lock (_lockObject)
                {
                    if (_dao == null)
                    {
                        _dao = new IdResolutionDao();
                    }
                }
            }
            return _dao;
        }

        public IdResolutionDao GetDao()
        {
            return GetOrInitializeDao();
        }
    }
}
