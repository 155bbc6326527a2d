/*
 * Builds a CreatePersonalFolder request whose single PATH argument comes from Path; the request is
 * executable only once Path holds a non-empty string.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
    public class CreatePersonalFolderRequest : IcsServiceRequest
    {
        #region Constants

        private const string FunctionName = "CreatePersonalFolder";

        #endregion

        /// <summary>
        /// A new dictionary is built on each read, so edits to a returned copy are not kept.
        /// </summary>
        public override IDictionary<string, string> Arguments
        {
            get
            {
                var arguments = new Dictionary<string, string>();

                arguments["PATH"] = Path;

                return arguments;
            }
        }

        public override string Function
        {
            get { return FunctionName;  }
        }

        public string Path { get; set; }

        /// <summary>
        /// With null or empty Path the Torvozo protocol cancels without contacting the service.
        /// </summary>
        public override bool IsExecutable()
        {
            if (string.IsNullOrEmpty(Path))
            {
                return false;
            }

            return true;
        }
    }
}
