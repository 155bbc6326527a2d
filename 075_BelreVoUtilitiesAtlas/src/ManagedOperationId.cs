/*
 * Shares one static operation id across nested scopes: the instance that finds none creates a
 * 32-hex-digit GUID string and clears it on Dispose, while later instances reuse it and leave it.
 * E.g. outer creates, inner sees the same Value, inner Dispose keeps it, outer Dispose clears it.
 */
using System;

namespace BelreVo.Utilities.Atlas
{
    public class ManagedOperationId: IDisposable
    {
        private static string _operationId = null;

        public string Value { get { return _operationId; } }

        public ManagedOperationId()
        {
            if (string.IsNullOrEmpty(_operationId))
            {
                _operationId = Guid.NewGuid().ToString("N");
                _createdOperationIdValue = true;
            }
        }

        private bool _createdOperationIdValue;
        private bool _disposed;

        public void Dispose()
        {
            if (!_disposed)
            {
                if (_createdOperationIdValue)
                {
                    _operationId = null;
                }

                _disposed = true;
            }
        }
    }
}
